''' <summary>
''' The content of the "Standard Environment" the installer ships (its structure and catalogue files
''' are written by these kernel calls at build time; the program itself only reads them): the class
''' tree the kernel and the editor look up by name, the properties and class settings they read, and
''' the default symbol libraries. Plainest working form: only what the program's code asks for.
''' Lines of Content: "Parent > Class" adds a class ("> Class" at the root), "Class : A, B" adds
''' text properties, "Class ! Setting = Value" sets a class setting, "Class ? Query = Text" adds an
''' explorer query (its query text) to a class.
''' </summary>
Public Class VeltaNoStandardEnvironment

    Private Const Content As String =
"> Root class
Root class : Name, Description
Root class ! Catalogue Index Property = Name
Root class ! Open new tab on creation = FALSE
Root class ! Control uniqueness = FALSE
Root class > Project
Project ! Allow save = TRUE
Root class > System
System ! Allow save = TRUE
Root class > Graphical element
Graphical element : Angle, Printable, Priority block, Scale, Sheet position
Graphical element > Construction Point
Construction Point : X, Y
Graphical element > Graphical object
Graphical object : Line color, Line width, Drawing color
Graphical object > Sheet
Sheet : Number, Title
Root class > Library
Root class > Revision
Revision : Approved by, Date, Number, Status
Revision > Revision branch
Root class > Option
Option : Option family
Root class > Stored configuration
Stored configuration : Boolean operator
Root class > Work field classes
Work field classes > Component
Work field classes > Control
Work field classes > Location
Location : Requires junctions, Try merge on System use
Location ! Id Property = Name
Project ? All Locations = GetAllLocations
Project ? Terminal Strips = GetAllTerminalStrips
Work field classes > Terminal Strip
Terminal Strip : Side A label, Side B label, Invert sides, Filter by locations, Show unresolved connectivity info, Show '(N/C)' for not connected, Allow terminal numbering
Work field classes > Terminal strip element
Terminal strip element > Terminal
Terminal strip element > End stop
Terminal strip element > Separator
Terminal strip element > Group marker
Work field classes > Terminal junction
Terminal junction > Ground terminal junction
Graphical object > Graphical block
Graphical block > Layout block
Graphical block > Work block
Work block > Graphical terminal junction"

    '''<summary>Sheet sizes (subclasses of Sheet) with their width and height in mm.</summary>
    Private Shared ReadOnly SheetSizes As Object()() = {New Object() {"A4", 297, 210}, New Object() {"A3", 420, 297}, New Object() {"A2", 594, 420}}

    Public Shared ReadOnly LibraryNames As String() = {"Symbol library", "IEC Symbol library", "Aus Symbol library"}

    Public Shared Sub Fill(ByVal Environment As VeltaNoEnvironment)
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
                        Environment.GetClassByName(Parts(0)).AddPropertyDefinition(PropertyName.Trim, VeltaNoSetting.Types.Text, "", True)
                    Next
                Case Line.Contains(" ! ")
                    Dim Parts As String() = Line.Split({" ! ", " = "}, StringSplitOptions.None)
                    Environment.GetClassByName(Parts(0)).AddSetting(Parts(1), VeltaNoSetting.Types.Text, Parts(2))
                Case Line.Contains(" ? ")
                    Dim Parts As String() = Line.Split({" ? ", " = "}, StringSplitOptions.None)
                    Dim NewQuery As New VeltaNoExplorerQuery(Environment.GetClassByName(Parts(0)), Parts(1), Parts(2))
            End Select
        Next

        ' As the sheet size creator makes them (VeltaNoSheetSizeCreator.CreateSheetSize).
        For Each Size As Object() In SheetSizes
            Dim SizeClass As VeltaNoClass = Environment.GetClassByName("Sheet").GetOrCreateClass(CStr(Size(0)), True)
            For Each Dimension As String() In {New String() {"Width", CStr(Size(1))}, New String() {"Height", CStr(Size(2))}}
                Dim Definition As VeltaNoPropertyDefinition = SizeClass.AddPropertyDefinition(Dimension(0), VeltaNoSetting.Types.Measurement, Dimension(1))
                Definition.IsVisibleProperty = False
                Definition.InitialValue = Dimension(1)
            Next
        Next

        Dim LibraryClass As VeltaNoClass = Environment.GetClassByName("Library")
        For Each LibraryName As String In LibraryNames
            Dim NewLibrary As New VeltaNoLibrary(LibraryClass.Catalogue, LibraryName, False, False, False, Environment)
            NewLibrary.Save(True, False, False)
        Next
        Environment.Save()
    End Sub

End Class
