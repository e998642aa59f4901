' Seeds the environment's built-in lists and applies version upgrade steps, bringing stored class
' settings, list contents and catalogue files up to date. Each UpgradeAfterLoad and V1_2_ routine
' first calls ShouldUpgrade with a version string and returns at once when it is false, so each
' change runs only under that guard. One group of steps edits in-memory definitions found by name,
' such as classes, numbering formats, lists of values and tree view column layouts. The other
' group walks the folder of a class's catalogue, loads each file through
' VeltaNoIO.LoadObjectStructure with the shared Session, edits the object, saves it, and then
' closes it or detaches it. A name lookup that returns Nothing ends a step quietly instead of
' raising an error.
Imports System.IO.Compression
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports WW

Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

    Private Sub UpdateQueryParameterDocumentations()
    End Sub

    ''' <summary>
    ''' Inserts or refreshes one query parameter documentation among the environment's children. Any
    ''' exception raised while searching or constructing is caught and discarded, so the caller gets
    ''' no sign of failure.
    ''' </summary>
    Private Sub CreateQueryParameterDocumentation(Name As String, Description As String, Syntax As String, Examples As String, Generic As Boolean)
        '
        ' Search if already exists
        Try
            For Each C In Children.List
                Dim D As VeltaNoQueryParameterDocumentation
                ' Children can be of any kind; TryCast yields Nothing for non-documentation
                ' children, and the test below skips them.
                D = TryCast(C, VeltaNoQueryParameterDocumentation)
                ' Matching ignores case and surrounding spaces, so an existing " where " is found
                ' by "WHERE". The matched entry then takes the caller's exact spelling and all
                ' four other fields.
                If D IsNot Nothing AndAlso D.Name.Trim.ToUpper = Name.Trim.ToUpper Then
                    D.Name = Name
                    D.Description = Description
                    D.Syntax = Syntax
                    D.Examples = Examples
                    D.Generic = Generic
                    ' Stops at the first match, so a later child with the same name is left
                    ' untouched.
                    Exit Sub
                End If
            Next
            '
            ' Create a new one if not found
            Dim Q As New VeltaNoQueryParameterDocumentation(Me, Name, Description, Syntax, Examples, Generic, False)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fans the call out to every class in ClassList; the actual refresh work is done by each
    ''' class's own UpdateQueryDocumentations.
    ''' </summary>
    Private Sub UpdateQueryDocumentations()
        For Each C In ClassList.Values
            C.UpdateQueryDocumentations()
        Next
    End Sub

    ''' <summary>
    ''' Ensures the built-in lists of values exist. Because each list is looked up before it is
    ''' created, this can be called repeatedly without making duplicates.
    ''' </summary>
    Private Sub MakeSureDefaultListOfValuesExist()
        '
        ' Wire colors
        Dim C As VeltaNoListOfValues
        ' Looks up the list first and creates it only if it is absent, so a list the user already
        ' has is kept as the same object.
        C = GetListOfValuesByName("Wire colors")
        '
        ' Create default list of values for wire colors
        If C Is Nothing Then
            C = GetOrCreateListOfValues("Wire colors", Nothing, False)
        End If
        ' Set on every call, even for a list that already existed, so the system flag is restored
        ' if it had been cleared.
        C.IsSystem = True
        '
        ' Upgrade values for color list
        If ShouldUpgrade("1.2.25") Then
            ' Replaces the whole value list, including any user edits, but only under the 1.2.25
            ' guard. Entries are joined with vbCrLf, one colour or colour combination per line.
            C.Values = "Black" & vbCrLf & "White" & vbCrLf & "Red" & vbCrLf & "Green" & vbCrLf & "Orange" & vbCrLf & "Blue" & vbCrLf & "White/Black" & vbCrLf & "Red/Black" & vbCrLf & "Green/Black" & vbCrLf & "Orange/Black" & vbCrLf & "Blue/Black" & vbCrLf & "Black/White" & vbCrLf & "Red/White" & vbCrLf & "Green/White" & vbCrLf & "Blue/White" & vbCrLf & "Black/Red" & vbCrLf & "White/Red" & vbCrLf & "Orange/Red" & vbCrLf & "Blue/Red" & vbCrLf & "Red/Green" & vbCrLf & "Orange/Green" & vbCrLf & "Black/White/Red" & vbCrLf & "White/Black/Red" & vbCrLf & "Red/Black/White" & vbCrLf & "Green/Black/White" & vbCrLf & "Orange/Black/White" & vbCrLf & "Blue/Black/White" & vbCrLf & "Black/Red/Green" & vbCrLf & "White/Red/Green" & vbCrLf & "Red/Black/Green" & vbCrLf & "Green/Black/Orange" & vbCrLf & "Orange/Black/Green" & vbCrLf & "Blue/White/Orange" & vbCrLf & "Black/White/Orange" & vbCrLf & "White/Red/Orange" & vbCrLf & "Orange/White/Blue " & vbCrLf & "White/Red/Blue" & vbCrLf & "Black/White/Green " & vbCrLf & "White/Black/Green" & vbCrLf & "Red/White/Green" & vbCrLf & "Green/White/Blue" & vbCrLf & "Orange/Red/Green" & vbCrLf & "Blue/Red/Green" & vbCrLf & "Black/White/Blue" & vbCrLf & "White/Black/Blue" & vbCrLf & "Red/White/Blue" & vbCrLf & "Green/Orange/Blue" & vbCrLf & "Orange/Red/Blue" & vbCrLf & "Blue/Red/Orange" & vbCrLf & "Black/Orange/Red"
        End If
        '
        ' Manufacturers
        Dim D As VeltaNoListOfValues
        ' Created if missing but given no values here, so a new list starts with whatever
        ' GetOrCreateListOfValues supplies; it is still flagged as system.
        D = GetOrCreateListOfValues("Manufacturers", Nothing, False)
        D.IsSystem = True
        '
        ' Text sizes
        Dim E As VeltaNoListOfValues
        E = GetListOfValuesByName("Text sizes")
        ' Unlike the wire colours, the sizes are written only when the list is newly created, so
        ' an existing list keeps its edited entries. This list is never flagged as system.
        If E Is Nothing Then
            E = GetOrCreateListOfValues("Text sizes", Nothing, False)
            ' One size per vbCrLf-separated line, rising from 8 to 200.
            E.Values = "8" & vbCrLf &
                       "9" & vbCrLf &
                       "10" & vbCrLf &
                       "11" & vbCrLf &
                       "12" & vbCrLf &
                       "13" & vbCrLf &
                       "14" & vbCrLf &
                       "15" & vbCrLf &
                       "16" & vbCrLf &
                       "17" & vbCrLf &
                       "18" & vbCrLf &
                       "19" & vbCrLf &
                       "20" & vbCrLf &
                       "22" & vbCrLf &
                       "24" & vbCrLf &
                       "26" & vbCrLf &
                       "28" & vbCrLf &
                       "30" & vbCrLf &
                       "40" & vbCrLf &
                       "50" & vbCrLf &
                       "60" & vbCrLf &
                       "80" & vbCrLf &
                       "100" & vbCrLf &
                       "120" & vbCrLf &
                       "140" & vbCrLf &
                       "160" & vbCrLf &
                       "200"
        End If
    End Sub

    ''' <summary>
    ''' Delegates the 1.2.204 change to each numbering format in NumberingFormats; the change itself
    ''' is carried out in Upgrade_V_1_2_204.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_204()
        '
        ' Only applies if before the change
        If Not ShouldUpgrade("1.2.204") Then
            '
            ' Already upgraded
            Exit Sub
        End If
        '
        ' Upgrade
        For Each N In NumberingFormats.Values
            N.Upgrade_V_1_2_204()
        Next
    End Sub
    ''' <summary>
    ''' Rewrites each connection file in the Connection catalogue, shifting its text offset and
    ''' pointing its wire text at a formula.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_152()
        '
        ' Only applies if before the change
        If Not ShouldUpgrade("1.2.152") Then
            '
            ' Already fixed
            Exit Sub
        End If
        '
        ' Fix cable indicators
        '
        ' Load each component, fix cable indicators
        Dim C As VeltaNoClass
        ' A missing class or catalogue ends the step before any file is read.
        C = GetClassByName("Connection")
        If C Is Nothing Then
            Exit Sub
        End If
        If C.Catalogue Is Nothing Then
            Exit Sub
        End If
        Dim F As String

        For Each F In Directory.GetFiles(C.Catalogue.Path)
            ' The extension is trimmed and compared case-insensitively against
            ' cstVeltaNoFileExtension, so other files in the folder are never loaded.
            If Path.GetExtension(F).Trim.ToUpper = cstVeltaNoFileExtension.ToUpper Then
                '
                ' Load object
                Dim O As VeltaNoConnection
                ' A file that loads as anything other than a VeltaNoConnection casts to Nothing
                ' and is skipped. For wires whose branch class is not under Harness branch, the
                ' offset grows by 40 (for example, 10 becomes 50). The shift is relative, so every
                ' pass over a file adds another 40.
                O = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, F, False, "", False, False, False), VeltaNoConnection)
                '
                ' Verify it exists
                If O IsNot Nothing Then
                    '
                    ' Verify wire is not a harness branch
                    If O.NetBranchClass Is Nothing OrElse Not O.NetBranchClass.IsSubClassOf("Harness branch", True) Then
                        '
                        ' Update offset
                        O.TextOffSet += 40
                    End If
                    '
                    ' Update wire color/number
                    If O.WireText IsNot Nothing Then
                        ' Overwrites any existing wire text with the formula. Value(True) is the
                        ' form used for writing throughout this file, while Value(False) is used
                        ' for reading.
                        O.WireText.Value(True) = "<r:GetParent.GetCableIndicatorWire.Number/Color>"
                    End If

                    '
                    ' Save
                    O.Save(True, True, False, True, False)
                    ' Save is called here with True as its fourth argument, unlike the other
                    ' loops. The object is then closed, whereas other steps detach it with
                    ' RemoveParent.
                    O.CloseObject(False)
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Marks the leading text objects of each connection as system objects.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_105()
        '
        ' Only applies if before the change
        If Not ShouldUpgrade("1.2.105") Then
            '
            ' Already fixed
            Exit Sub
        End If
        '
        ' Fix connection texts, set IsSystem = True
        '
        ' Load each component, fix some properties
        Dim C As VeltaNoClass
        C = GetClassByName("Connection")
        If C Is Nothing Then
            Exit Sub
        End If
        '
        ' Loop object in class
        If C.Catalogue Is Nothing Then Exit Sub
        Dim F As String

        ' There is no extension filter here, so every file in the folder is loaded; only files
        ' that cast to VeltaNoConnection are changed.
        For Each F In Directory.GetFiles(C.Catalogue.Path)
            Dim O As VeltaNoConnection
            O = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, F, False, "", False, False, False), VeltaNoConnection)
            '
            ' Make sure the first two text objects are system
            If O IsNot Nothing Then
                Dim Count As Integer
                Count = 0
                ' Only text objects are counted; other graphical children are passed over. With
                ' children [line, text, text, text], the first two texts are flagged, and the loop
                ' stops after the second because Count is then 2. With a single text, only that
                ' one is flagged.
                For Each X In O.ChildrenGraphicalObjects.List
                    Dim T As VeltaNoTextObject
                    T = TryCast(X, VeltaNoTextObject)
                    If T IsNot Nothing Then
                        T.IsSystem = True
                        Count += 1
                        If Count > 1 Then
                            Exit For
                        End If
                    End If
                Next
                '
                ' Save
                O.Save(True, True, False, False, False)
                ' Each connection is saved even if it had no text objects. It is then detached
                ' from the Session rather than closed.
                O.RemoveParent(Session, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates three named terminal junction files so that their label formulas use DisplayedLabel
    ''' instead of JunctionIndex.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_96()
        If Not ShouldUpgrade("1.2.96") Then
            '
            ' Already upgraded
            Exit Sub
        End If
        '
        ' Objects to upgrade
        Dim L As New List(Of String)
        ' File names must match exactly as written, including the two spaces in this first name.
        ' File.Exists skips any name with no file on disk.
        L.Add(Path.DirectorySeparatorChar & "Terminal  showing TS info.VeltaNoFile")
        L.Add(Path.DirectorySeparatorChar & "Terminal Showing TS Info (IEC).VeltaNoFile")
        L.Add(Path.DirectorySeparatorChar & "Terminal Showing TS Info IEC Hor.VeltaNoFile")
        '
        ' Verify catalogue
        Dim C As VeltaNoClass
        ' The class is looked up through Environment(True), not on this instance.
        C = Environment(True).GetClassByName("Graphical terminal junction")
        If C Is Nothing Then
            Exit Sub
        End If
        '
        ' Loop in list and upgrade existing files
        For Each P In L
            Dim FullPath As String
            ' Each list entry already starts with the directory separator, so plain concatenation
            ' with the catalogue path gives the full file path.
            FullPath = C.Catalogue.Path & P
            If File.Exists(FullPath) Then
                Dim O As VeltaNoGraphicalTerminalJunction
                O = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, FullPath, False, "", False, False, False), VeltaNoGraphicalTerminalJunction)
                If O IsNot Nothing Then
                    '
                    ' Update the DisplayedLabel formula
                    For Each C2 In O.ChildrenGraphicalObjects.List
                        Dim T As VeltaNoTextObject
                        T = TryCast(C2, VeltaNoTextObject)
                        If T IsNot Nothing Then
                            ' Replace changes every occurrence in the trimmed text; for example,
                            ' "<r:JunctionIndex>" becomes "<r:DisplayedLabel>". The trimmed value
                            ' is what gets written back, so surrounding spaces are dropped. Texts
                            ' without the word are left unchanged.
                            If T.Value(False).Trim.Contains("JunctionIndex") Then
                                T.Value(True) = T.Value(False).Trim.Replace("JunctionIndex", "DisplayedLabel")
                            End If
                        End If
                    Next
                    '
                    ' save and close
                    O.Save(True, True, False, False, False)
                    ' The object is saved even if no text changed, then closed.
                    O.CloseObject(False)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Gives the Terminal junction class an ID Property setting defaulting to Name and a Control
    ''' uniqueness setting defaulting to cstVeltaNoTRUE.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_94()
        '
        ' Only applies if before the change
        If Not ShouldUpgrade("1.2.94") Then
            '
            ' Already upgraded
            Exit Sub
        End If
        '
        ' Create class settings 
        Dim C As VeltaNoClass
        C = GetClassByName("Terminal junction")
        If C Is Nothing Then Exit Sub
        C.AddSetting("ID Property", VeltaNoSetting.Types.Text, "Name", False, True, True, False)
        C.AddSetting("Control uniqueness", VeltaNoSetting.Types.Boolean, cstVeltaNoTRUE, False, True, True, False)
        Dim N As VeltaNoNumberingFormat
        ' If the standard numbering format is missing, the two settings are still added; only the
        ' format assignment is skipped.
        N = GetNumberingFormatByName("Standard basic numbering format")
        If N IsNot Nothing Then
            C.SetNumberingFormat(N, True)
        End If


    End Sub

    ''' <summary>
    ''' Makes no edits of its own: each connection is loaded and saved again, so the file is
    ''' rewritten in the form that Save produces.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_91()
        '
        ' Only applies if before the change
        If Not ShouldUpgrade("1.2.91") Then
            '
            ' already done
            Exit Sub
        End If
        '
        ' Load and save each connection
        Dim C As VeltaNoClass
        C = GetClassByName("Connection")
        If C Is Nothing Then
            Exit Sub
        End If
        '
        ' List files
        If C.Catalogue Is Nothing Then Exit Sub
        Dim Files() As String
        ' The file list is read once into an array before the loop starts.
        Files = Directory.GetFiles(C.Catalogue.Path)

        For Each X In Files
            Dim O As VeltaNoConnection
            ' Files that do not cast to VeltaNoConnection give Nothing and are skipped.
            O = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, X, False, "", False, False, False), VeltaNoConnection)
            If O IsNot Nothing Then
                O.Save(True, True, False, False, False)
                ' Detaches the object from the Session after saving.
                O.RemoveParent(Session, True)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Left-aligns the wire text of each connection in the Connection catalogue.
    ''' </summary>
    Public Sub UpgradeAfterLoadV1_2_88()
        '
        ' Only applies if before the change
        If Not ShouldUpgrade("1.2.88") Then
            '
            ' already done
            Exit Sub
        End If
        '
        ' Load each component, fix some properties
        Dim C As VeltaNoClass
        C = GetClassByName("Connection")
        If C Is Nothing Then
            Exit Sub
        End If
        '
        ' Loop object in class
        For Each F In Directory.EnumerateFiles(C.Catalogue.Path)
            ' Each file has its own Try, so an exception on one file is discarded and the loop
            ' moves on to the next file.
            Try
                Dim O As VeltaNoConnection
                O = TryCast(VeltaNoIO.LoadObjectStructure(VeltaNoIO.VeltaNoIOTypes.File, Session, F, False, "", False, False, False), VeltaNoConnection)
                '
                ' Set Line only objects
                If O IsNot Nothing Then
                    If O.WireText IsNot Nothing Then
                        O.WireText.Alignment = VeltaNoTextObject.TextAlignments.Left
                        ' Only connections that have a wire text are saved and detached; the
                        ' others are loaded and left as they are.
                        O.Save(True, False, False, False, False)
                        O.RemoveParent(Session, True)
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sets the Folder class column layout named "Table of content".
    ''' </summary>
    Private Sub V1_2_113_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.113") Then Exit Sub
        '
        ' Add properties to table of content
        Try
            Dim C As VeltaNoClass
            C = GetClassByName("Folder")
            ' Each vbCrLf-separated line describes one column as Name, Index, Hidden, Inclusive
            ' and BridgeColumn pairs. Index values run from 0 to 5, each used once. In index
            ' order, the shown columns are Folder, Number, Title and Description; Class name and
            ' Tag frozen are hidden.
            If C Is Nothing Then Exit Sub
            '
            ' Set tree view column
            C.SetTreeViewColumnOrderAndDisplay("Table of content",
                "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Description;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Number;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Title;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Tag frozen;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Folder;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets two column layouts on the Location class and deletes the Not connected element class.
    ''' </summary>
    Private Sub V1_2_154_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.154") Then Exit Sub
        '
        ' Add properties to table of content
        Try
            Dim C As VeltaNoClass
            C = GetClassByName("Location")
            ' The layouts are set only when Location exists, but the deletion below runs either
            ' way. In the fuse list, Index runs from 0 to 17 with each value used once, and
            ' Reference is at 2.
            If C IsNot Nothing Then
                '
                ' Set tree view column
                C.SetTreeViewColumnOrderAndDisplay("Fuse list",
                    "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Description;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Image;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Virtual part;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Tag;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Part number;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Size;Index:8;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Manufacturer;Index:7;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Located in;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Web;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Quantity;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Displayed in catalogue;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Tag frozen;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Max current;Index:14;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Fuse size;Index:15;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Page No.;Index:16;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Type;Index:17;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Reference;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
                ' Index here runs from 0 to 16 with each value used once. Reference takes 0 and
                ' Located in takes 1, so both come first, unlike in the fuse list.
                C.SetTreeViewColumnOrderAndDisplay("Location parts-list",
                    "Name:Class name;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Description;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Image;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Virtual part;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Tag;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Part number;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Manufacturer;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Located in;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Web;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Quantity;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Max current;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Size;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Displayed in catalogue;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Tag frozen;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Reference;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Current;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                    "Name:Voltage;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False")
            End If
            '
            ' Delete obsolete class
            Dim D As VeltaNoClass
            ' This sits in the same Try as the layouts, so an exception while setting them also
            ' skips the deletion.
            D = GetClassByName("Not connected element")
            If D IsNot Nothing Then
                ' Deletes the class object itself; the meaning of the four flags lies in
                ' DeleteObject.
                D.DeleteObject(True, False, True, False)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Sets the Component class layout named "Wiring pin-out table".
    ''' </summary>
    Private Sub V1_2_136_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.136") Then Exit Sub
        '
        ' Add properties to table of content
        Try
            Dim C As VeltaNoClass
            C = GetClassByName("Component")
            ' Of the seven columns, only Terminal/Pin (index 5) and Connected To (index 6) are not
            ' hidden.
            If C Is Nothing Then Exit Sub
            '
            ' Set tree view column
            C.SetTreeViewColumnOrderAndDisplay("Wiring pin-out table",
                "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Name;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Label;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Connected To;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                "Name:Terminal/Pin;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Turns off uniqueness control on the Terminal junction class. A missing class is skipped, and
    ''' exceptions are caught and discarded.
    ''' </summary>
    Private Sub V1_2_123_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.123") Then Exit Sub
        '
        ' Disable uniqueness control on terminal junctions
        Try
            Dim TSC As VeltaNoClass
            TSC = GetClassByName("Terminal junction")
            If TSC IsNot Nothing Then
                TSC.ControlUniqueness = False
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Walks every class returned by GetClassList.
    ''' </summary>
    Private Sub V1_2_122_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.122") Then Exit Sub
        For Each C As VeltaNoClass In GetClassList()
            '
            ' Get part number property
            Dim P As VeltaNoPropertyDefinition
            ' The class's default indexer returns a property definition or Nothing; classes
            ' without this property are skipped.
            P = C("Part number", True)
            If P IsNot Nothing Then
                ' Assigning the same literal used for the lookup leaves the stored name exactly as
                ' written here.
                P.Name = "Part number"
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sets the Terminal strip layout named "Stacked terminals".
    ''' </summary>
    Private Sub V1_2_119_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.119") Then Exit Sub
        '
        ' Add properties to table of content
        Dim C As VeltaNoClass
        C = GetClassByName("Terminal strip")
        If C Is Nothing Then Exit Sub
        ' There is no Try here, unlike the neighbouring steps, so an exception from
        ' SetTreeViewColumnOrderAndDisplay reaches the caller. Index runs from 0 to 11, each value
        ' used once.
        C.SetTreeViewColumnOrderAndDisplay("Stacked terminals",
            "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Ref.;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Connected to Side A;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Connected to Side B;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Side A Label;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Side B Label;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Flow Through;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Name;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Tag frozen;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Wire number;Index:10;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Wire type;Index:11;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
    End Sub
    ''' <summary>
    ''' Applies the same five-column layout to both the Project and the System class.
    ''' </summary>
    Private Sub V1_2_155_Upgrade()
        '
        ' Only upgrade if needed
        If Not ShouldUpgrade("1.2.155") Then Exit Sub
        '
        ' Add properties to table of content
        Dim C As VeltaNoClass
        C = GetClassByName("Project")
        ' The key "Table of contents" is a different string from the "Table of content" key used
        ' for Folder in the 1.2.113 step. A missing Project class does not stop the System update
        ' below.
        If C IsNot Nothing Then C.SetTreeViewColumnOrderAndDisplay("Table of contents",
            "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Description;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Number;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Title;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Folder;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        Dim S As VeltaNoClass
        S = GetClassByName("System")
        ' Same spec as for Project: Folder, Number and Title are shown, while Class name and
        ' Description are hidden.
        If S IsNot Nothing Then S.SetTreeViewColumnOrderAndDisplay("Table of contents",
            "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Description;Index:2;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Number;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Title;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
            "Name:Folder;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
    End Sub

End Class
