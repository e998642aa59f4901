''' <summary>
''' The content of the "Standard Environment" the installer ships (its structure and catalogue files
''' are written by these kernel calls at build time; the program itself only reads them): the class
''' tree the kernel and the editor look up by name, the properties and class settings they read, and
''' the default symbol libraries. Plainest working form: only what the program's code asks for.
''' Lines of Content: "Parent > Class" adds a class ("> Class" at the root), "Class : A, B=Value" adds
''' text properties (B with a default value), "Class ! Setting = Value" sets a class setting, "Class ? Query = Text" adds an
''' explorer query (its query text) to a class ("Class ? Query = Text ; Grid" one shown as a grid), "Numbering format Name = Value ; Scope" adds a
''' numbering format and "Class ! Numbering format = Name" numbers the class with it, "Cardinality
''' rules A, B" adds the link rules the code links objects under, "Class + SubClass" lets the user
''' create SubClass objects under Class objects (a composition rule), "Class < SubClass" lets Class
''' objects hold SubClass objects that the program creates or moves there (not the user).
''' </summary>
Public Class VeltaNoStandardEnvironment

    Private Const Content As String =
"Cardinality rules Represents, GroupedIn, ImplementedBy, WiredWith, SplitWith, RoutedThrough, Locatedin, ConnectedTo, ProcessRenumberingWith, LayoutInstanceOf, IsIncludedIn, LugConnection, LaysOn, LayoutReprentationOf, IsReferenceOf, CorrespondsTo
> Root class
Root class : Name, Description, Stored order number, Modify built system, Tag frozen
Root class ! Catalogue Index Property = Name
Root class ! Open new tab on creation = FALSE
Root class ! Control uniqueness = FALSE
Root class > Project
Project ! Allow save = TRUE
Project : Default sheet size
Project ? Sheets = GetFoldersAndSheets
Project ? Table of contents = GetAllSheets
Project ? Unrepresented pin-out blocks = GetUnrepresentedLayoutViews
Project ! Default Query = Sheets
Root class > System
System ! Allow save = TRUE
System ? Sheets = GetFoldersAndSheets
System ? Table of contents = GetAllSheets
System ! Default Query = Sheets
Root class > Graphical element
Graphical element : Angle=0, Printable=TRUE, Priority block, Scale=1, Sheet position
Graphical element ! Forced to grid = FALSE
Graphical element > Construction Point
Construction Point : X, Y
Construction Point > Connection Point
Connection Point : Allow autoconnect=TRUE, Connected wire numbering format, Default Label, Implements connection port=TRUE, Linked Port ObjectID, Type
Graphical element > Graphical object
Graphical object : Line color, Line width=1, Drawing color
Graphical object > Sheet
Sheet : Number, Title
Numbering format Sheet numbering format = <#> ; Global
Sheet ! ID Property = Number
Sheet ! Numbering format = Sheet numbering format
Graphical object : Displayed=TRUE, Sub-selectable, Background object, Line Style, Draw line=TRUE, Fill, Fill color=-11645362, Fill color transparency=255
Graphical object ! Allow rotate = TRUE
Sheet + Graphical object
Graphical object > Line Segment
Graphical object > Rectangle object
Rectangle object : Chamfered Corner Radius=0
Rectangle object > Image object
Image object : ImagePath
Graphical object > Circle (diameter)
Graphical object > Circle (radius)
Graphical object > Polyline
Polyline > Revision cloud
Revision cloud : Max border arcs radius=500
Graphical object > Spline
Graphical object > Arc
Graphical object > Ellipse
Graphical object > Text
Text : Value, Size=20, Font, Color, Alignment, Bold, Italic, Underlined, Strikeout, Word wrap, Max width, Opaque background, Draw contour, Contour color=-16777216, Contour width=1, Contour line style
Text > Text template
Text > Cross Reference
Cross Reference : Type, Sub-selectable=TRUE
Text template : AddAtCreation, Description
Graphical object > Dimension
Graphical object > Layout representation
Layout representation : Show drillhole pattern=FALSE, Show dimensions=FALSE, Partial layout view=FALSE
Dimension : Arrow length=300, Arrow width=100, Arrow display type, Orthogonality
Root class > Library
Root class > Library class folder
Library class folder : Referenced class, Numbering format
Library : Symbol standard, Folder alphabetical sort
Library ! Allow save = TRUE
Root class > Revision
Revision : Approved by, Date, Number, Status=Open
Numbering format Revision numbering format = <#> ; Global
Revision ! ID Property = Number
Revision ! Control uniqueness = TRUE
Revision ! Numbering format = Revision numbering format
Revision > Revision branch
Root class > Option
Option : Option family
Root class > Stored configuration
Stored configuration : Boolean operator
Root class > Work field classes
Numbering format Component by rung numbering format = <r:GetSheetNumber><r:GetRowNumber><r:Class.Prefix><#> ; Global
Numbering format Wire by rung numbering format = <r:GetSheetNumber><r:GetRowNumber><#>
Work field classes > Component
Component : Quantity=1
Component ! Quantity property = Quantity
Component ! Allow save = TRUE
Work field classes > Location
Location : Requires junctions, Try merge on System use
Location ! Id Property = Name
Project ? All Locations = GetAllLocations
Project ? Terminal Strips = GetAllTerminalStrips
Work field classes > Terminal Strip
Terminal Strip : Side A label, Side B label, Invert sides, Filter by locations, Show unresolved connectivity info, Show '(N/C)' for not connected, Allow terminal numbering
Terminal Strip ? Single level view = GetWorkObjects(Class:""Terminal strip element"")
Terminal Strip ? Stacked terminal view = GetStackedViewElements
Terminal Strip ! Default Query = Single level view
Work field classes > Terminal strip element
Terminal strip element > Terminal
Terminal strip element > End stop
Terminal strip element > Separator
Terminal strip element > Group marker
Root class > Connection port group
Connection port group : Type, Flow Through
Connection port group > Terminal junction
Terminal junction : Label, ConnectedSideA, ConnectedSideB
Terminal junction ! ID Property = Name
Terminal junction > Ground terminal junction
Root class > Connection port
Connection port ! ID Property = Name
Connection port : Type
Connection port > Bridge Connection Port
Graphical object > Graphical block
Graphical block > Layout block
Layout block : Width, Height, Insertion point X offset=0, Insertion point Y offset=0, Active layer, Left clearance=0, Right clearance=0, Top clearance=0, Bottom clearance=0, Expand query, Direction, Show dimensions, Pin-out block=FALSE
Root class > Layout layer
Layout block < Layout layer
Graphical block : Draw contour, Contour color, Contour line Style, Contour offset=0, Contour width=1, Use drawing color
Graphical block ! Allow save = TRUE
Graphical block > Connection
Connection : Net class, Net branch class, Width=40, Connection dot size=60, Text offset=0, Text position=50, Wire text position=50, Minimal length to show number=0, Orthogonal, Priority connection, Hide arrow, Hide cabling info, Hide number, Show dotted when external
Graphical block > OPR
OPR : Allow multi-links=FALSE
OPR > Horizontal-Left OPR
OPR > Horizontal-Right OPR
OPR > Vertical-Top OPR
OPR > Vertical-Bottom OPR
Graphical block > Work block
Work block : Work object class, Default part number
Work block ! Required points for creation = 1
Graphical block > Title Block
Title Block ! Required points for creation = 0
Title Block : Show coordinates=FALSE, Title block position=Lower right, Use line numbers=FALSE, Isolate numbering by rung number section=FALSE, Cross reference format=<r:GetSheetNumber>.<r:GetColumnNumber>, Coordinates width=500, Coordinates font=Arial, Coordinates font size=200, Coordinates font Bold=FALSE, Coordinates font Italic=FALSE, Coordinates font Strikeout=FALSE, Coordinates font Underlined=FALSE, Coordinates inside line=FALSE, Coordinates separators=TRUE, Overlap coordinates=FALSE
Title Block : Row separation method=Number of rows, Row fixed number=6, Row fixed height=5000, Row numbering type=Alphabetical, Row display order=Ascending, Row number start value=1, Row normalising character, Row top offset=0, Row bottom offset=0
Title Block : Column separation method=Number of columns, Column fixed number=8, Column fixed width=5000, Column numbering type=Numerical, Column display order=Left to right, Column number start value=1
Text > Title block coordinates settings
Title block coordinates settings : Row top offset=0, Row bottom offset=0
Graphical object > Graphical grouping
Graphical grouping ! Required points for creation = 1
System + Graphical grouping
Work block > Graphical terminal junction
Graphical block > Connection point block
Work block > Graphical PLC Module
Graphical PLC Module : Orientation, AutoDraw Connection
Work block > Graphical I-O
Work block > Cable indicator
Work block > Graphical connector pin
Cable indicator : Width=40
Work block > List block
Work block > List header
List header : Query, Direction=Down, Use List item block from work object=FALSE, Source object query
List header > Terminal strip list header
Terminal strip list header : Bridge line color=-16777216, Bridge line width=10, Bridge dot diameter=60, Bridge overlapping offset=20
Terminal strip list header > TS Header
Graphical block > List item
List item : Listed object class
List item > Terminal list item
Terminal list item : Levels=1
List block : Query, Sort ascending=TRUE, Sorting query, Source object query, Font name=Arial, Font size=25, Font color=-16777216
Project + Location
Terminal Strip + Terminal
Terminal < Terminal junction
Root class > Connection point group
Connection point group : Flow Through
Connection point group > Junction
Connection point group > PLC IO
PLC IO > Digital Input
PLC IO > Digital Output
PLC IO > Analog Input
PLC IO > Analog Output
PLC IO > Relay Output
Connection point group > Feed common
Connection point group > Return common
Connection point group > Generic terminal (Left)
Connection point group > Generic terminal (Right)
Connection point group > Communication port (Left)
Connection point group > Communication port (Right)
Connection point group > Pin
Connection point group > NO
NO ! Text prefix = NO
Connection point group > NC
NC ! Text prefix = NC
Connection port group > I-O
I-O : Description, Name, Address, Requires terminals, Connected to, Module block, Required item tag, Required wire numbers, Required Location, Required Owner PLC, Required Module, Required Junction Box, Required Terminals, Required location for connected item
I-O ! ID Property = Name
Work field classes > PLC
Work field classes > PLC Module
PLC Module > DI Module
PLC Module > DO Module
PLC Module > AI Module
PLC Module > AO Module
Project + PLC
PLC < PLC Module
Project ? All PLCs = GetAllPLCs
Project ? UnassignedIOs = GetAllUnassignedIOs
PLC ? Modules = GetModules
PLC ? Wiring list = GetAllIOs ; Grid
PLC ! Default Query = Modules
PLC Module ? IOs = GetChildrenIOs
Work field classes : Tag, Tag frozen
Numbering format Standard basic numbering format = <r:Class.Prefix><#> ; Global
Component ! Id Property = Tag
Component ! Prefix = -K
Component ! Numbering format = Standard basic numbering format
Project + Component
Component + Layout block
Component ? Layout = GetWorkObjects(Class:""Layout block"")
Component ? Connection ports = GetConnectionPorts
Component ? Wiring pin-out table = GetConnectionPorts
Component + Connection port
Project ? Components = GetAllComponents
Location + Layout block
Location ? Layout = GetWorkObjects(Class:""Layout block"")
Layout block ? Elements to layout = GetElementsToLayout
Layout block : Opaque background=FALSE, Use background color=FALSE, Background color=-1
Graphical object > Layout instance
Layout instance > Stretchable Layout instance
Work field classes > Rail
Rail : Length=1000, Justification
Rail ! Stretchable = TRUE
Work field classes > Wire duct
Wire duct : Length=1000
Wire duct ! Stretchable = TRUE
Location < Rail
Location < Wire duct
Work field classes > Net
Net : Number
Net ! ID Property = Number
Net ! Control uniqueness = TRUE
Net ! Numbering format = Standard basic numbering format
Net > Control
Net > Cable
Cable : Wire numbering type, Flip, List of values for wire numbering, Twisted group, Length
Cable ! Id Property = Tag
Numbering format Cable numbering format = -W<#> ; Global
Cable ! Numbering format = Cable numbering format
Cable > Control cable
Cable > Twisted group
Twisted group : Twisted group=TRUE
Project + Cable
Cable + Wire
Cable < Twisted group
Project ? Cables = GetAllCables
Cable ? Wires = GetWires
Cable ! Default Query = Wires
Work field classes > Wire
Wire : Number
Wire ! Id Property = Number
Numbering format Cable wire numbering format = <#> ; Local
Wire ! Numbering format = Cable wire numbering format
Work field classes > Connector
Connector : Gender, List of values for pin numbering
Connector ! Id Property = Tag
Numbering format Connector numbering format = -X<#> ; Global
Connector ! Numbering format = Connector numbering format
Connection port group > Connector pin
Connector pin : Number
Connector pin ! Id Property = Number
Connector pin ! Numbering format = Cable wire numbering format
Project + Connector
Connector + Connector pin
Project ? All Connectors = GetAllConnectors
Connector ? Connector pins = GetWorkObjects(Class:""Connector pin"")
Connector ! Default Query = Connector pins"

    '''<summary>Sheet sizes (subclasses of Sheet) with their width and height in drawing units
    '''(hundredths of a mm, as the environment's ANSI Legal sheet: 35600 x 21600).</summary>
    Private Shared ReadOnly SheetSizes As Object()() = {New Object() {"A4", 29700, 21000}, New Object() {"A3", 42000, 29700}, New Object() {"A2", 59400, 42000}}

    Public Shared ReadOnly LibraryNames As String() = {"Symbol library", "IEC Symbol library", "Aus Symbol library"}

    Public Shared Sub Fill(ByVal Environment As VeltaNoEnvironment)
        ' The structure is being built, as by ValidateClassStructure: no library is asked for yet.
        Environment.ValidatingClassStructure = True
        For Each Line As String In Content.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Select Case True
                Case Line.Contains(" > "), Line.StartsWith("> ")
                    Dim Names As String() = Line.Split({">"c}, 2)
                    Dim Parent As VeltaNoObject = Environment
                    If Names(0).Trim <> "" Then Parent = Environment.GetClassByName(Names(0).Trim)
                    Dim NewClass As New VeltaNoClass(Parent, Names(1).Trim, True)
                Case Line.Contains(" : ")
                    Dim Parts As String() = Line.Split({" : "}, StringSplitOptions.None)
                    For Each PropertyName As String In Parts(1).Split(","c)
                        Dim NameAndDefault As String() = (PropertyName & "=").Split("="c)
                        Environment.GetClassByName(Parts(0)).AddPropertyDefinition(NameAndDefault(0).Trim, VeltaNoSetting.Types.Text, NameAndDefault(1).Trim, True)
                    Next
                Case Line.Contains(" ? ")
                    Dim Parts As String() = Line.Split({" ? ", " = ", " ; "}, StringSplitOptions.None)
                    Dim NewQuery As New VeltaNoExplorerQuery(Environment.GetClassByName(Parts(0)), Parts(1), Parts(2), "", Parts(1), Parts.Length > 3, "Show", "General", True)
                Case Line.StartsWith("Cardinality rules ")
                    For Each RuleName As String In Line.Substring("Cardinality rules ".Length).Split(","c)
                        Dim NewRule As New VeltaNoCardinalityRule(Environment, RuleName.Trim, "N", "N", True)
                    Next
                Case Line.StartsWith("Numbering format ")
                    Dim Parts As String() = Line.Substring("Numbering format ".Length).Split({" = ", " ; "}, StringSplitOptions.None)
                    Dim NewNumberingFormat As New VeltaNoNumberingFormat(Environment, True)
                    NewNumberingFormat.Name = Parts(0)
                    NewNumberingFormat.Value = Parts(1)
                    If Parts.Length > 2 Then NewNumberingFormat.UniquenessScope = CType([Enum].Parse(GetType(VeltaNoNumberingFormat.UniquenessScopes), Parts(2)), VeltaNoNumberingFormat.UniquenessScopes)
                Case Line.Contains(" + "), Line.Contains(" < ")
                    Dim Parts As String() = Line.Split({" + ", " < "}, StringSplitOptions.None)
                    Environment.GetClassByName(Parts(0)).GetOrCreateCompositionRule(Parts(1), True, Line.Contains(" + "))
                Case Line.Contains(" ! Numbering format = ")
                    Dim Parts As String() = Line.Split({" ! Numbering format = "}, StringSplitOptions.None)
                    Environment.GetClassByName(Parts(0)).SetNumberingFormat(Environment.GetNumberingFormatByName(Parts(1)), True)
                Case Line.Contains(" ! ")
                    Dim Parts As String() = Line.Split({" ! ", " = "}, StringSplitOptions.None)
                    Environment.GetClassByName(Parts(0)).AddSetting(Parts(1), VeltaNoSetting.Types.Text, Parts(2))
            End Select
        Next
        Environment.ValidatingClassStructure = False

        ' As the sheet size creator makes them (VeltaNoSheetSizeCreator.CreateSheetSize).
        For Each Size As Object() In SheetSizes
            Dim SizeClass As VeltaNoClass = Environment.GetClassByName("Sheet").GetOrCreateClass(CStr(Size(0)), True)
            For Each Dimension As String() In {New String() {"Width", CStr(Size(1))}, New String() {"Height", CStr(Size(2))}}
                Dim Definition As VeltaNoPropertyDefinition = SizeClass.AddPropertyDefinition(Dimension(0), VeltaNoSetting.Types.Measurement, Dimension(1))
                Definition.IsVisibleProperty = False
                Definition.InitialValue = Dimension(1)
            Next
        Next

        ' The text each new wire carries (the one a named connection writes its net into), empty.
        Dim ConnectionText As New VeltaNoTextTemplate(Environment.GetClassByName("Connection"), "Connection text")
        ConnectionText.Value = ""
        ConnectionText.AddAtCreation = True
        ' The closing date of a revision is stored as ticks, which a Date property shows as a date.
        Environment.GetClassByName("Revision")("Date", True).PropertyType = VeltaNoSetting.Types.Date

        Dim LibraryClass As VeltaNoClass = Environment.GetClassByName("Library")
        For Each LibraryName As String In LibraryNames
            Dim NewLibrary As New VeltaNoLibrary(LibraryClass.Catalogue, LibraryName, False, False, False, Environment)
            ' Its default list block, which grid queries are placed on sheets with: a titled table.
            Dim ListBlockFolder As VeltaNoLibraryClassFolder = NewLibrary.GetOrCreateSpecificLibraryClass(Environment.GetClassByName("List block"))
            Dim ListTitle As New VeltaNoTextObject(ListBlockFolder, "Title", New Point(0, 0))
            ListTitle.Name = "Title"
            Dim MainListBlock As New VeltaNoListBlock(ListBlockFolder, New List(Of VeltaNoGraphicalObject) From {ListTitle}, Nothing, "List block")
            ListTitle.DeleteObject(False, False) ' the block holds its copy
            ' Its default OPR of each orientation (Library.DefaultOPR): a frame on its connection point.
            For Each OPRClassName As String In {"Horizontal-Left OPR", "Horizontal-Right OPR", "Vertical-Top OPR", "Vertical-Bottom OPR"}
                Dim OPRFolder As VeltaNoLibraryClassFolder = NewLibrary.GetOrCreateSpecificLibraryClass(Environment.GetClassByName(OPRClassName))
                Dim DefaultOPR As New VeltaNoOPR(OPRFolder, Nothing, Nothing, OPRClassName)
                DefaultOPR.SetPosition(New Point(0, 0), False)
                Dim Frame As New VeltaNoRectangleObject(DefaultOPR, New Point(-500, -250), New Point(500, 250))
            Next
            ' Its component symbol, the template block a component class's own block starts from (Open
            ' template block for class): a frame with a connection point on each side that wires end on
            ' (on the grid, 300). And its default wire (Library.DefaultConnection). Both in their class
            ' folders, where the code looks them up, and in a folder the library panel shows (it shows
            ' no class folder), where the user picks them to place a symbol and to draw wires.
            Dim SymbolsFolder As New VeltaNoLibraryFolder(NewLibrary, "Symbols")
            For Each Folders As VeltaNoObject() In {New VeltaNoObject() {NewLibrary.GetOrCreateSpecificLibraryClass(Environment.GetClassByName("Component")), NewLibrary.GetOrCreateSpecificLibraryClass(Environment.GetClassByName("Connection"))}, New VeltaNoObject() {SymbolsFolder, SymbolsFolder}}
                Dim ComponentSymbol As New VeltaNoWorkBlock(Folders(0), Nothing, Nothing, "Work block", False, False, False, "Component")
                Dim ComponentFrame As New VeltaNoRectangleObject(ComponentSymbol, New Point(-600, -600), New Point(1200, 1200))
                For Each X As Integer In {-600, 600}
                    Dim SymbolPoint As New VeltaNoConnectionPoint(ComponentSymbol, X, 0)
                Next
                Dim DefaultWire As New VeltaNoConnection(Folders(1))
                DefaultWire.EquipotentialClass = Environment.GetClassByName("Control")
                DefaultWire.ConnectionText.Value = "<r:Parent.GetNet.Number>" ' shows its net's number, as a named connection's wire
            Next
            ' The channel symbol of every kind of PLC channel (one connection point) that the block
            ' generator places on module blocks.
            Dim ChannelSymbol As New VeltaNoGraphicalIO(NewLibrary.GetOrCreateSpecificLibraryClass(Environment.GetClassByName("Connection point group")), Nothing, Nothing)
            Dim ChannelPoint As New VeltaNoConnectionPointBlock(ChannelSymbol, Nothing, Nothing)
            ChannelPoint.SetPosition(New Point(0, 0), False)
            NewLibrary.Save(True, False, False)
        Next
        ' A rail and a wire duct in their class catalogues, each with its layout (a 35 mm rail, a
        ' 60 mm duct), as the catalogue import saves parts: what Add rail / Add wire duct place.
        For Each Part As String() In {New String() {"Rail", "Rail 35 mm", "3500"}, New String() {"Wire duct", "Wire duct 60 mm", "6000"}}
            Dim CataloguePart As VeltaNoWorkObject = If(Part(0) = "Rail", New VeltaNoRail(Environment.Session), CType(New VeltaNoWireDuct(Environment.Session), VeltaNoWorkObject))
            CataloguePart.CatalogueIDProperty.SetValue(CataloguePart, Part(1), True)
            Dim PartLayout As New VeltaNoLayoutBlock(CataloguePart, 10000, CInt(Part(2)))
            PartLayout.DrawContour = True
            CataloguePart.Save(True, True, False, False, False)
            Environment.Session.RemoveChild(CataloguePart, True)
        Next
        Environment.Save()
    End Sub

End Class
