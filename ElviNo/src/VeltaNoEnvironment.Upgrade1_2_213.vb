' Applies one environment upgrade step that rewrites the "Harness BOM" tree-view column layout of
' the Harness class. Control passes through three calls in order: ShouldUpgrade gates the step on
' the version string "1.2.213", GetClassByName fetches the class, and
' SetTreeViewColumnOrderAndDisplay receives the whole layout as a single string. That string holds
' one line per column, joined with vbCrLf. Each line is a set of Key:Value pairs separated by
' semicolons, naming the column and giving its Index, Hidden, Inclusive and BridgeColumn settings.
' The layout is written out literally, so changing a column means editing its line in that string.
Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

    ''' <summary>
    ''' Upgrade step for environments older than 1.2.213. It sets the Harness BOM column layout.
    ''' </summary>
    Private Sub V1_2_213_Upgrade()
        ' Unlike the 1.2.157 and 1.2.158 steps there is no Try here. An error from
        ' SetTreeViewColumnOrderAndDisplay reaches the caller.
        If Me.ShouldUpgrade("1.2.213") Then
            ' The class is looked up by the exact name "Harness", and the reference is used only
            ' inside this step. In the string passed below, a line's position is not its column
            ' position. For example, Part number is the eighth line but carries Index 1. Each
            ' Index from 0 to 35 appears exactly once. Every line carries Inclusive:FALSE and
            ' BridgeColumn:False, so only Index and Hidden differ from one column to the next.
            ' Inclusive is written in capitals while Hidden and BridgeColumn are not, and the text
            ' is passed on exactly as written.
            Dim Harness As VeltaNoClass = Me.GetClassByName("Harness")
            ' Without a Harness class the step does nothing and raises no error.
            If Harness Is Nothing = False Then
                ' 36 columns with Indexes 0 to 35. Part number at 1 and Manufacturer at 2 are
                ' placed ahead of Description at 3, though listed after Tag. Visible columns are
                ' Class name, Part number, Manufacturer, Description and Qty. Qty and Quantity are
                ' separate columns, and only Qty is shown.
                Harness.SetTreeViewColumnOrderAndDisplay("Harness BOM", _
                    "Name:Class name;Index:0;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Description;Index:3;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Image;Index:4;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Virtual part;Index:5;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Displayed in catalogue;Index:6;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Show Work ID value on sub-parts;Index:7;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag;Index:8;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Part number;Index:1;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Manufacturer;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Located in;Index:9;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Function;Index:10;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Web;Index:11;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Assembly;Index:12;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Quantity;Index:13;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Tag frozen;Index:14;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Label;Index:15;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Order Number;Index:16;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:CL Part Number;Index:17;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:MF Part Number;Index:18;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Assigned Function;Index:19;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Qty;Index:20;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Where used;Index:21;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Input voltage;Index:22;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Output voltage;Index:23;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Power;Index:24;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Current;Index:25;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:ALT PN;Index:26;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:SupplierA;Index:27;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:SupplierA PN;Index:28;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:SupplierB;Index:29;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:SupplierB PN;Index:30;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:SupplierC;Index:31;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:SupplierC PN;Index:32;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Supplier;Index:33;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Supplier Code;Index:34;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf & _
                    "Name:Length;Index:35;Hidden:True;Inclusive:FALSE;BridgeColumn:False")
            End If
        End If
    End Sub

End Class
