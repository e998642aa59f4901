' Holds the schema upgrade steps, the find-or-create helpers, the system settings and the
' accessors of an environment object, which sits at the root of a tree of classes, queries, rules
' and settings. Version-gated upgrade routines patch classes, settings and queries in environments
' saved before a given version. The find-or-create helpers look up the lists that the accessors
' rebuild by scanning direct children, and create an object only when its name is absent. Icons
' are read from disk into a standard set, and a dark set is then derived from it. Grid values,
' cardinality rules and libraries are cached in fields and invalidated only where a setter clears
' a flag.
Option Strict Off
Option Explicit On 

Imports System.Drawing.Drawing2D
Imports WW.Cad.Model
Imports WW.Cad.Drawing
Imports WW.Math


Imports System.Drawing
Imports WW.Cad.Model.Tables
  Partial Public Class VeltaNoEnvironment
    Inherits VeltaNoObject

#Region "Properties-related functions"

    ''' <summary>
    ''' Upgrades an environment to 1.0.86.0. It adds the company settings, hides and presets sheet
    ''' dimensions, and releases some Project property definitions from system status. ShouldUpgrade
    ''' decides whether this runs at all, so every step below applies at most once per environment
    ''' version. New environments get the same company settings from DefineSystemSettings.
    ''' </summary>
    Public Sub VBETA1086_Upgrade()
      If Not Me.ShouldUpgrade("1.0.86.0") Then Return
      'Add company settings
      Me.AddSetting("Company name", VeltaNoSetting.Types.Text, "", False, False, True)
      Me.AddSetting("Street address", VeltaNoSetting.Types.Text, "", False, False, True)
      ' The returned setting objects are kept for Phone number and City, because the MoveChild
      ' call below needs both of them.
      Dim Phone_SettingObject As VeltaNoSetting = Me.AddSetting("Phone number", VeltaNoSetting.Types.Text, "", False, False, True)
      Me.AddSetting("Email address", VeltaNoSetting.Types.Text, "", False, False, True)

      'Reposition City setting
      Dim City_SettingObject As VeltaNoSetting = Me.AddSetting("City", VeltaNoSetting.Types.Text, "", False, False, True)
      ' Repositions City relative to Phone number among this object's children. This is why City
      ' is added after the other company settings.
      Me.MoveChild(City_SettingObject, Phone_SettingObject, False)

      'Define A0, A1, A2, A3, A4, A4 (Portrait) and B1 formats sizes
      For Each CurrentPair As KeyValuePair(Of String, VeltaNoClass) In Me.ClassList
        ' ClassList is rebuilt by ListClasses each time it is read, so the For Each reads it once
        ' and walks that snapshot.
        Dim CurrentClass As VeltaNoClass = CurrentPair.Value
        ' Height and Width are used without a null check. Every class that passes this test must
        ' define both, or the property assignments below raise a NullReferenceException.
        If CurrentClass.IsSubClassOf("Sheet", False) Then
          'Hide Height and width settings
          Dim Height_PropertyDefinitionObject As VeltaNoPropertyDefinition = CurrentClass.Item("Height")
          Height_PropertyDefinitionObject.IsVisibleProperty = False
          Dim Width_PropertyDefinitionObject As VeltaNoPropertyDefinition = CurrentClass.Item("Width")
          Width_PropertyDefinitionObject.IsVisibleProperty = False
          ' Only the names listed here get new defaults. Any other Sheet subclass is still hidden,
          ' marked system and has its initial value copied from whatever default it already had.
          ' For example, ISO A4 gets height 21000 and width 29700, and ISO A4 (Portrait) gets the
          ' same two numbers swapped.
          Select Case CurrentClass.Name
            Case "ISO A0"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "84100"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "118900"
            Case "ISO A1"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "59400"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "84100"
            Case "ISO A2"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "42000"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "59400"
            Case "ISO A3"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "29700"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "42000"
            Case "ISO A4"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "21000"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "29700"
            Case "ISO A4 (Portrait)"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "29700"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "21000"
            Case "ISO B1"
              Height_PropertyDefinitionObject.PropertyDefaultValue(True) = "70700"
              Width_PropertyDefinitionObject.PropertyDefaultValue(True) = "100000"
          End Select
          ' The initial value is copied from the default only after the Select Case, so a class
          ' matched above starts with its new size.
          Height_PropertyDefinitionObject.InitialValue = Height_PropertyDefinitionObject.PropertyDefaultValue(False)
          Width_PropertyDefinitionObject.InitialValue = Width_PropertyDefinitionObject.PropertyDefaultValue(False)
          CurrentClass.IsSystem = True
        End If
      Next

      'Make project property definitions non system
      Dim Project_ClassObject As VeltaNoClass = Me.GetClassByName("Project")
      ' Project_ClassObject is not checked for Nothing. Each property definition is looked up by
      ' its own name, though, and any that is missing is skipped without error.
      Dim Designed_PropertyDefinitionObject As VeltaNoPropertyDefinition = Project_ClassObject.Item("Designed by")
      If Designed_PropertyDefinitionObject IsNot Nothing Then Designed_PropertyDefinitionObject.IsSystem = False
      Dim Designed_date_PropertyDefinitionObject As VeltaNoPropertyDefinition = Project_ClassObject.Item("Designed date")
      If Designed_date_PropertyDefinitionObject IsNot Nothing Then Designed_date_PropertyDefinitionObject.IsSystem = False
      Dim Verified_PropertyDefinitionObject As VeltaNoPropertyDefinition = Project_ClassObject.Item("Verified by")
      If Verified_PropertyDefinitionObject IsNot Nothing Then Verified_PropertyDefinitionObject.IsSystem = False
      Dim Verified_date_PropertyDefinitionObject As VeltaNoPropertyDefinition = Project_ClassObject.Item("Verified date")
      If Verified_date_PropertyDefinitionObject IsNot Nothing Then Verified_date_PropertyDefinitionObject.IsSystem = False
      Dim verification_PropertyDefinitionObject As VeltaNoPropertyDefinition = Project_ClassObject.Item("Vérification")
      If verification_PropertyDefinitionObject IsNot Nothing Then verification_PropertyDefinitionObject.IsSystem = False
      Dim Conception_PropertyDefinitionObject As VeltaNoPropertyDefinition = Project_ClassObject.Item("Conception")
      If Conception_PropertyDefinitionObject IsNot Nothing Then Conception_PropertyDefinitionObject.IsSystem = False
    End Sub

    ''' <summary>
    ''' Upgrades an environment to 1.0.81.0. Component classes get a column layout for "Terminals
    ''' per channels", and then every class, Component or not, has its TreeViewColumnOrderAndDisplay
    ''' setting hidden if it has one.
    ''' </summary>
    Public Sub VBETA1081_Upgrade()
      If Not Me.ShouldUpgrade("1.0.81.0") Then Return
      For Each CurrentPair As KeyValuePair(Of String, VeltaNoClass) In Me.ClassList
        Dim CurrentClass As VeltaNoClass = CurrentPair.Value
        If CurrentClass.IsSubClassOf("Component", True) Then
          ' The layout string holds one line per column, separated by CRLF. Each line is a set of
          ' Key:Value pairs separated by semicolons. Seven columns are indexed 0 to 6, and Class
          ' name, Description and Connected wire numbering format are hidden.
          CurrentClass.SetTreeViewColumnOrderAndDisplay("Terminals per channels", "Name:Class name;Index:0;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                                                                                  "Name:Description;Index:1;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                                                                                  "Name:Name;Index:2;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                                                                                  "Name:Connected wire numbering format;Index:3;Hidden:True;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                                                                                  "Name:Label;Index:4;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                                                                                  "Name:Channel name;Index:5;Hidden:False;Inclusive:FALSE;BridgeColumn:False" & vbCrLf &
                                                                                  "Name:Channel type;Index:6;Hidden:False;Inclusive:FALSE;BridgeColumn:False")
        End If
        ' This runs outside the Component test, so it reaches every class in ClassList.
        Dim OrderSetting As VeltaNoSetting = CurrentClass.GetSettingByName("TreeViewColumnOrderAndDisplay")
        If OrderSetting IsNot Nothing Then
          OrderSetting.Displayed = False
        End If
      Next
    End Sub
#End Region
    
#Region "Upgrades"
    ''' <summary>
    ''' Deletes the Rails and Wire ducts queries from the Location class. It does nothing if the
    ''' class is absent, and it skips either query that is not in AllClassQueries.
    ''' </summary>
    Private Sub RemoveRailsAndWireductQueriesFromLocationClass()
      Dim LocationClass As VeltaNoClass = Me.GetClassByName("Location")
      If LocationClass Is Nothing Then Exit Sub
      Dim Queries As Dictionary(Of String, VeltaNoExplorerQuery) = LocationClass.AllClassQueries
      If Queries.ContainsKey("Rails") Then
        Dim VeltaNoExplorerQueryObject As VeltaNoExplorerQuery = Queries.Item("Rails")
        VeltaNoExplorerQueryObject.DeleteObject()
      End If
      If Queries.ContainsKey("Wire ducts") Then
        Dim VeltaNoExplorerQueryObject As VeltaNoExplorerQuery = Queries.Item("Wire ducts")
        VeltaNoExplorerQueryObject.DeleteObject()
      End If
    End Sub

    ''' <summary>
    ''' Clears IsSystem on every sub-object that GetSubObjectsCollection returns for the given
    ''' object, except settings, which keep their flag.
    ''' </summary>
    Private Sub RemoveSystemFlagForObject(ByVal CurrentObject As VeltaNoObject)
      For Each CurrentSubObject As VeltaNoBaseObject In CurrentObject.GetSubObjectsCollection(CurrentObject).List
        If TypeOf CurrentSubObject IsNot VeltaNoSetting Then
          CurrentSubObject.IsSystem = False
        End If
      Next
    End Sub

    ''' <summary>
    ''' Points the Work block class's "Work object class" property at the environment root and at
    ''' the "Work field class list" query. It exits silently when the class or the property is
    ''' missing.
    ''' </summary>
    Private Sub UpdateWorkObjectClassPropertyInWorkBlockClass()
      Dim WorkBlockClass As VeltaNoClass = Me.GetClassByName("Work block")
      If WorkBlockClass Is Nothing Then Exit Sub
      Dim PropertyDefinitionObject As VeltaNoPropertyDefinition = WorkBlockClass.Item("Work object class")
      If PropertyDefinitionObject Is Nothing Then Exit Sub
      PropertyDefinitionObject.RootQuery = "GetEnvironment"
      PropertyDefinitionObject.ExplorerQueryName = "Work field class list"
    End Sub

    ''' <summary>
    ''' Walks every sub-object of the environment and gives each explorer query cell a "Column
    ''' Header Text" setting with an empty default.
    ''' </summary>
    Private Sub UpdateQueryCells()
      Dim ElementsByID As VeltaNoDictionary = Me.GetSubObjectsCollection(Me)

      For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In ElementsByID.List
        Dim CurrentVeltaNoExplorerQueryCell As VeltaNoExplorerQueryCell = TryCast(CurrentVeltaNoBaseObject, VeltaNoExplorerQueryCell)
        If CurrentVeltaNoExplorerQueryCell IsNot Nothing Then
          CurrentVeltaNoExplorerQueryCell.AddSetting("Column Header Text", VeltaNoSetting.Types.Text, "", False, False, True)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Adds six settings to every explorer query in the environment. "Show index as row value" is
    ''' typed Text, while the other flags are Boolean. The Boolean flags default to cstVeltaNoFALSE,
    ''' and the secondary query name defaults to empty.
    ''' </summary>
    Private Sub UpdateExplorerQueries()
      Dim ElementsByID As VeltaNoDictionary = Me.GetSubObjectsCollection(Me)

      For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In ElementsByID.List
        Dim CurrentVeltaNoExplorerQuery As VeltaNoExplorerQuery = TryCast(CurrentVeltaNoBaseObject, VeltaNoExplorerQuery)
        If CurrentVeltaNoExplorerQuery IsNot Nothing Then
          CurrentVeltaNoExplorerQuery.AddSetting("Show index as row value", VeltaNoSetting.Types.Text, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
          CurrentVeltaNoExplorerQuery.AddSetting("Expand tree", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
          CurrentVeltaNoExplorerQuery.AddSetting("Secondary query name", VeltaNoSetting.Types.Text, "", False, False, True)
          CurrentVeltaNoExplorerQuery.AddSetting("Hidden", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
          CurrentVeltaNoExplorerQuery.AddSetting("ShowSubColumnHeaders", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
          CurrentVeltaNoExplorerQuery.AddSetting("Use extended label", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Adds the "Root query" and "Explorer query name" settings, with empty defaults, to every
    ''' property definition in the environment.
    ''' </summary>
    Private Sub UpdatePropertyDefinition()
      Dim ElementsByID As VeltaNoDictionary = Me.GetSubObjectsCollection(Me)

      For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In ElementsByID.List
        Dim CurrentVeltaNoPropertyDefinition As VeltaNoPropertyDefinition = TryCast(CurrentVeltaNoBaseObject, VeltaNoPropertyDefinition)
        If CurrentVeltaNoPropertyDefinition IsNot Nothing Then
          CurrentVeltaNoPropertyDefinition.AddSetting("Root query", VeltaNoSetting.Types.Text, "", False, False, True)
          CurrentVeltaNoPropertyDefinition.AddSetting("Explorer query name", VeltaNoSetting.Types.Text, "", False, False, True)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Adds a Boolean "Hidden" setting, defaulting to false, to every composition rule. "Disallow
    ''' as child" is added in a separate pass below, so each can be called on its own.
    ''' </summary>
    Private Sub UpdateCompositionRules()
      Dim ElementsByID As VeltaNoDictionary = Me.GetSubObjectsCollection(Me)

      For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In ElementsByID.List
        Dim CurrentVeltaNoCompositionRule As VeltaNoCompositionRule = TryCast(CurrentVeltaNoBaseObject, VeltaNoCompositionRule)
        If CurrentVeltaNoCompositionRule IsNot Nothing Then
          CurrentVeltaNoCompositionRule.AddSetting("Hidden", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
        End If
      Next
    End Sub

    Private Sub UpdateDisallowAsChildSettingForCompositionRules()
      Dim ElementsByID As VeltaNoDictionary = Me.GetSubObjectsCollection(Me)

      For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In ElementsByID.List
        Dim CurrentVeltaNoCompositionRule As VeltaNoCompositionRule = TryCast(CurrentVeltaNoBaseObject, VeltaNoCompositionRule)
        If CurrentVeltaNoCompositionRule IsNot Nothing Then
          CurrentVeltaNoCompositionRule.AddSetting("Disallow as child", VeltaNoSetting.Types.Boolean, VeltaNoObject.cstVeltaNoFALSE, False, False, True)
        End If
      Next
    End Sub

#End Region

#Region "Creation tools"
    ''' <summary>
    ''' Returns the class named ClassName if ListClasses already has it, and otherwise constructs a
    ''' new one under Parent. For an existing class, IsSystem and Parent are ignored. A non-blank
    ''' ObjectID overwrites its ID when the two differ.
    ''' </summary>
    Private Function GetOrCreateClass(ByVal Parent As VeltaNoObject, ByVal ClassName As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal ObjectID As String = "") As VeltaNoClass
      Dim dummy As SortedList(Of String, VeltaNoClass) = Nothing
      Dim ExistingClassesList As SortedList(Of String, VeltaNoClass) = ListClasses(Nothing, dummy)
      If ExistingClassesList.ContainsKey(ClassName) Then
        ' A blank or whitespace ObjectID means "keep whatever ID the existing class has".
        If ObjectID.Trim() <> "" Then
          Dim ClassObject As VeltaNoClass = ExistingClassesList.Item(ClassName)
          If ClassObject.ObjectID <> ObjectID Then
            ClassObject.OverwriteObjectID(ObjectID)
          End If
          Return ClassObject
        Else
          Return ExistingClassesList.Item(ClassName)
        End If
      Else
        Return New VeltaNoClass(Parent, ClassName, IsSystem, ObjectID:=ObjectID)
      End If
    End Function
    ''' <summary>
    ''' Returns an existing format with this name unchanged, and ignores every other argument in
    ''' that case. Only a newly created format receives IsSystem, ObjectID and the listed
    ''' properties. NumberingFormats rescans the children on each call.
    ''' </summary>
    Private Function GetOrCreateNumberingFormat(ByVal Name As String, Optional ByVal IsSystem As Boolean = False, Optional ByVal Value As String = "", Optional ByVal UniquenessScope As VeltaNoNumberingFormat.UniquenessScopes = VeltaNoNumberingFormat.UniquenessScopes.Local, Optional ByVal Type As VeltaNoNumberingFormat.NumberingTypes = VeltaNoNumberingFormat.NumberingTypes.Numerical, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal OrderNumberPrefix As String = "", Optional ByVal EmptyFirstValue As Boolean = False, Optional ByVal ObjectID As String = "") As VeltaNoNumberingFormat
      If Me.NumberingFormats.ContainsKey(Name) Then
        Return Me.NumberingFormats.Item(Name)
      Else
        Dim NewNumberingFormat As New VeltaNoNumberingFormat(Me, IsSystem, ObjectID:=ObjectID)
        With NewNumberingFormat
          .Name = Name
          .Value = Value
          .UniquenessScope = UniquenessScope
          .Type = Type
          .ReadOnly = [ReadOnly]
          .OrderNumberPrefix = OrderNumberPrefix
          .EmptyFirstValue = EmptyFirstValue
        End With
        Return NewNumberingFormat
      End If
    End Function

    ''' <summary>
    ''' Returns the list of values with this name as it stands, or creates one. A non-null
    ''' CurrentList is copied into the new list in order. A null list leaves the new list empty.
    ''' </summary>
    Private Function GetOrCreateListOfValues(ByVal Name As String, Optional ByVal CurrentList As List(Of String) = Nothing, Optional ByVal IsSystem As Boolean = False) As VeltaNoListOfValues
      If Me.ListOfValues.ContainsKey(Name) Then
        Return Me.ListOfValues.Item(Name)
      Else
        Dim NewListOfValues As New VeltaNoListOfValues(Me, IsSystem)
        NewListOfValues.Name = Name
        If CurrentList IsNot Nothing Then
          For Each CurrentElement As String In CurrentList
            NewListOfValues.AddValue(CurrentElement)
          Next
        End If
        Return NewListOfValues
      End If
    End Function

    ''' <summary>
    ''' Unlike the other helpers, this one also updates an existing rule: its source and destination
    ''' cardinalities are overwritten, while IsSystem and CardinalityRuleID apply only to a new
    ''' rule. Both cardinalities default to "N". The lookup goes through the CardinalityRules cache,
    ''' not through a fresh scan.
    ''' </summary>
    Private Function GetOrCreateCardinalityRule(ByVal Name As String, Optional ByVal SourceCardinality As String = "N", Optional ByVal DestinationCardinality As String = "N", Optional ByVal IsSystem As Boolean = False, Optional ByVal CardinalityRuleID As String = "") As VeltaNoCardinalityRule
      If Me.CardinalityRules.ContainsKey(Name) Then
        Dim CardinalityRule As VeltaNoCardinalityRule = Me.CardinalityRules.Item(Name)
        CardinalityRule.SourceCardinality = SourceCardinality
        CardinalityRule.DestinationCardinality = DestinationCardinality
        Return CardinalityRule
      Else
        Return New VeltaNoCardinalityRule(Me, Name, SourceCardinality, DestinationCardinality, IsSystem, ObjectID:=CardinalityRuleID)
      End If
    End Function
#End Region

#Region "VeltaNoSettings"
    ''' <summary>
    ''' Declares the settings every environment carries. The base class's settings are defined
    ''' first, then the environment's own. Most of them are marked inherit:=True.
    ''' </summary>
    Protected Overrides Sub DefineSystemSettings()
      MyBase.DefineSystemSettings()
      ' Name and Path default to reference strings naming the parent's Name and Path rather than
      ' literal text.
      Me.AddSetting("Name", VeltaNoSetting.Types.Text, "<r:GetParent.Name>", True, True)
      Me.AddSetting("Path", VeltaNoSetting.Types.Text, "<r:GetParent.Path>", True, True)
      Me.AddSetting("Grid step", VeltaNoSetting.Types.Measurement, "300", inherit:=True)
      Me.AddSetting("Sub-grid step", VeltaNoSetting.Types.Integer, "4", inherit:=True)
      Me.AddSetting("Multi-phase spacing", VeltaNoSetting.Types.Integer, "2", inherit:=True)
      ' Colors are stored as the decimal string of a signed ARGB integer. Opaque (245,245,245)
      ' becomes -657931, and (255,106,0) becomes -38400.
      Me.AddSetting("Back color", VeltaNoSetting.Types.Color, Color.FromArgb(255, 245, 245, 245).ToArgb.ToString, inherit:=True)
      Me.AddSetting("Phantom objects color", VeltaNoSetting.Types.Color, Color.FromArgb(255, 255, 106, 0).ToArgb.ToString, inherit:=True)

      'Add company settings
      Me.AddSetting("Company name", VeltaNoSetting.Types.Text, "", inherit:=True)
      Me.AddSetting("Street address", VeltaNoSetting.Types.Text, "", inherit:=True)
      Me.AddSetting("Phone number", VeltaNoSetting.Types.Text, "", inherit:=True)
      Me.AddSetting("Email address", VeltaNoSetting.Types.Text, "", inherit:=True)
      Me.AddSetting("City", VeltaNoSetting.Types.Text, "", inherit:=True)

      ' This overload takes a forced list type, a list constant and a default entry, so the value
      ' is picked from cstNumberingOrientationsPerPages. The wire crossing setting below works the
      ' same way.
      Me.AddSetting("Numbering orientation in sheets", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstNumberingOrientationsPerPages, cstTopDownThenLeftRightOrientation, inherit:=True)

      Me.AddSetting("Default library name", VeltaNoSetting.Types.Text, "Symbol library", inherit:=False, ReadOnly:=True)
      Me.AddSetting("Initial revision class", VeltaNoSetting.Types.VeltaNoObject, "", inherit:=True)
      Me.AddSetting("Wire crossing display", VeltaNoSetting.Types.Text, VeltaNoSetting.ListTypes.Forced, cstWireCrossingList, cstWireCrossingStandard, inherit:=True)

    End Sub
#End Region

    ''' <summary>
    ''' Chooses between the dark and the standard icon dictionaries by the session's DarkMode flag.
    ''' Both are filled by LoadIcons.
    ''' </summary>
    Public ReadOnly Property Icons As Dictionary(Of String, Image)
      Get
        Select Case Me.Session.DarkMode
          Case True
            Return _DarkModeIcons
          Case False
            Return _StandardIcons
        End Select
      End Get
    End Property

    ''' <summary>
    ''' The default property, so an environment can be indexed directly with an icon name. Lookups
    ''' use file names as keys. A missing or null entry falls back to the "Default" icon, which must
    ''' therefore exist, or Item raises KeyNotFoundException.
    ''' </summary>
    Default Public ReadOnly Property GetIconByName(ByVal name As String) As Bitmap
      Get
        Dim CurrentImage As Image = Nothing
        If Me.Icons.ContainsKey(name) Then
          CurrentImage = Me.Icons(name)
        End If

        If CurrentImage IsNot Nothing Then Return CType(CurrentImage, Bitmap)

        Return Me.Icons.Item("Default")
      End Get
    End Property

    ''' <summary>
    ''' Loads every file in the icons folder into the standard set, keyed by file name with its
    ''' extension. It returns without change if the folder does not exist. Names already loaded are
    ''' skipped, so a repeated call only adds new files.
    ''' </summary>
    Public Sub LoadIcons()
      'Fill the icons list
      Dim IconPath As String = Me.EnvironmentPath & VeltaNoEnvironment.cstIconsPath
      If Not System.IO.Directory.Exists(IconPath) Then Exit Sub
      For Each CurrenticonName As String In System.IO.Directory.EnumerateFiles(IconPath)
        Dim IconFile As System.IO.FileInfo = New System.IO.FileInfo(CurrenticonName)
        If Not (_StandardIcons.ContainsKey(IconFile.Name)) Then
          Try
            ' Image.FromFile keeps the file open until the image is disposed. Copying it into a
            ' new Bitmap inside Using releases the file while keeping the pixels.
            Using ImageObject As Image = Image.FromFile(CurrenticonName)
              _StandardIcons.Add(IconFile.Name, New Bitmap(ImageObject))
            End Using
          Catch ex As Exception

          End Try
        End If
      Next

      ' Dark icons are derived from the standard set, so they must be rebuilt after it changes.
      ' This runs even when no file was added.
      Me.InitialiseDarkModeIcons()

    End Sub

    ''' <summary>
    ''' Builds one dark entry per standard icon under the same key. Entries are set through the
    ''' indexer, so repeated calls overwrite rather than duplicate. An icon that is not a Bitmap
    ''' gets a Nothing entry.
    ''' </summary>
    Private Sub InitialiseDarkModeIcons()
      'Replace all white pixels colors by dark colors.
      For Each CurrentIcon As KeyValuePair(Of String, Image) In _StandardIcons
        Dim CurrentImage = CurrentIcon.Value
        Dim CurrentBitmap = TryCast(CurrentImage, Bitmap)
        Dim CurrentDarkModeImage As Image = Nothing
        If CurrentBitmap IsNot Nothing Then
          CurrentDarkModeImage = VeltaNoCommonControlTools.GetDarkModeIcon(CurrentBitmap)
        Else
          CurrentDarkModeImage = CurrentDarkModeImage
        End If
        _DarkModeIcons(CurrentIcon.Key) = CurrentDarkModeImage
      Next
    End Sub


    ''' <summary>
    ''' The environment is the root of its own tree, so it returns itself, and LoadIfEmpty has no
    ''' effect here.
    ''' </summary>
    Public Overrides ReadOnly Property [Environment](Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
      'Returns the environment to which the object belongs.
      Get
        Return Me
      End Get
    End Property

    ''' <summary>
    ''' Builds a new dictionary of the direct children that are classes on every read. Nested
    ''' classes are not included.
    ''' </summary>
    Public ReadOnly Property ChildrenClasses As VeltaNoDictionary
      Get
        Dim Results As New VeltaNoDictionary
        For Each CurrentVeltaNoBaseBObject As VeltaNoBaseObject In Me.Children.List
          Dim CurrentValue As VeltaNoClass = TryCast(CurrentVeltaNoBaseBObject, VeltaNoClass)
          If CurrentValue IsNot Nothing Then
            Results.Add(CurrentValue)
          End If
        Next
        Return Results
      End Get
    End Property

    ''' <summary>
    ''' UserQueries, NumberingFormats and ListOfValues are rebuilt from direct children on each read
    ''' and sorted by name. When two children share a name, the first one met is kept.
    ''' </summary>
    Public ReadOnly Property UserQueries() As SortedDictionary(Of String, VeltaNoCustomQuery)
      Get
        Dim Results As New SortedDictionary(Of String, VeltaNoCustomQuery)
        For Each CurrentVeltaNoObject As VeltaNoObject In Me.Children.List
          If VeltaNoObject.VeltaNoTypeTest(CurrentVeltaNoObject, GetType(VeltaNoCustomQuery)) Then
            Dim CurrentCustomQuery As VeltaNoCustomQuery = CurrentVeltaNoObject
            If Not Results.ContainsKey(CurrentCustomQuery.Name) Then
              Results.Add(CurrentCustomQuery.Name, CurrentCustomQuery)
            End If
          End If
        Next
        Return Results
      End Get
    End Property

    Public ReadOnly Property NumberingFormats() As SortedDictionary(Of String, VeltaNoNumberingFormat)
      Get
        Dim Results As New SortedDictionary(Of String, VeltaNoNumberingFormat)
        For Each CurrentVeltaNoObject As VeltaNoObject In Me.Children.List
          If VeltaNoObject.VeltaNoTypeTest(CurrentVeltaNoObject, GetType(VeltaNoNumberingFormat)) Then
            Dim CurrentNumberingFormat As VeltaNoNumberingFormat = CurrentVeltaNoObject
            If Not Results.ContainsKey(CurrentNumberingFormat.Name) Then
              Results.Add(CurrentNumberingFormat.Name, CurrentNumberingFormat)
            End If
          End If
        Next
        Return Results
      End Get
    End Property

    ''' <summary>
    ''' Keyed by the class name of each rule rather than by a rule name. Duplicates are not skipped
    ''' here, so two rules for the same class make Add raise an ArgumentException.
    ''' </summary>
    Public ReadOnly Property CompositionRules() As SortedDictionary(Of String, VeltaNoCompositionRule)
      Get
        Dim Results As New SortedDictionary(Of String, VeltaNoCompositionRule)
        For Each CurrentVeltaNoObject As VeltaNoObject In Me.Children.List
          If VeltaNoObject.VeltaNoTypeTest(CurrentVeltaNoObject, GetType(VeltaNoCompositionRule)) Then
            Dim CurrentCompositionRule As VeltaNoCompositionRule = CurrentVeltaNoObject
            Results.Add(CurrentCompositionRule.ClassName, CurrentCompositionRule)
          End If
        Next
        Return Results
      End Get
    End Property

    ''' <summary>
    ''' Built once, from the children of the Library class's catalogue, and then reused while the
    ''' field stays set. Keys are trimmed and upper-cased, so " Main " and "main" collide, and the
    ''' first library found wins. The Library class must exist, or the loop raises a
    ''' NullReferenceException.
    ''' </summary>
    Public ReadOnly Property Libraries() As SortedDictionary(Of String, VeltaNoLibrary)
      Get
        If _CashedLibraries Is Nothing Then
          _CashedLibraries = New SortedDictionary(Of String, VeltaNoLibrary)
          Dim LibraryClass As VeltaNoClass = Me.GetClassByName("Library")
          For Each CurrentVeltaNoObject As VeltaNoObject In LibraryClass.Catalogue.Children.List
            If VeltaNoObject.VeltaNoTypeTest(CurrentVeltaNoObject, GetType(VeltaNoLibrary)) Then
              Dim CurrentLibrary As VeltaNoLibrary = CurrentVeltaNoObject
              Dim CurrentLibraryName As String = CurrentLibrary.Name
              If Not _CashedLibraries.ContainsKey(CurrentLibraryName.Trim.ToUpper) Then
                _CashedLibraries.Add(CurrentLibraryName.Trim.ToUpper, CurrentLibrary)
              End If
            End If
          Next
        End If
        Return _CashedLibraries
      End Get
    End Property

    Public ReadOnly Property ListOfValues As SortedDictionary(Of String, VeltaNoListOfValues)
      Get
        Dim Results As New SortedDictionary(Of String, VeltaNoListOfValues)
        For Each CurrentVeltaNoObject As VeltaNoObject In Me.Children.List
          If VeltaNoObject.VeltaNoTypeTest(CurrentVeltaNoObject, GetType(VeltaNoListOfValues)) Then
            Dim CurrentListOfValues As VeltaNoListOfValues = CurrentVeltaNoObject
            If Not Results.ContainsKey(CurrentListOfValues.Name) Then
              Results.Add(CurrentListOfValues.Name, CurrentListOfValues)
            End If
          End If
        Next
        Return Results
      End Get
    End Property

    ''' <summary>
    ''' The environment's name is the folder that contains its file. For example,
    ''' D:\Work\Std\setup.sky gives "Std". An empty FilePath gives "".
    ''' </summary>
    Public ReadOnly Property Name() As String
      Get
        If Me.FilePath.Trim <> "" Then
          Return IO.Directory.GetParent(Me.FilePath).Name
        Else
          Return ""
        End If
      End Get
    End Property

    ''' <summary>
    ''' Full path of the folder containing the file, such as D:\Work\Std for the example above. The
    ''' *Path properties below append their constants directly to it, without adding a separator.
    ''' </summary>
    Public ReadOnly Property EnvironmentPath() As String
      Get
        If Me.FilePath.Trim <> "" Then
          Return IO.Directory.GetParent(Me.FilePath).FullName
        Else
          Return ""
        End If
      End Get
    End Property


    ''' <summary>
    ''' Never returns Nothing: an unset path reads as "". This is what lets Name and EnvironmentPath
    ''' call Trim on it safely.
    ''' </summary>
    Public Overrides Property FilePath() As String
      'Contains the path of the sky file
      Get
        Try
          If _FilePath Is Nothing Then
            _FilePath = ""
          End If
          Return _FilePath
        Catch ex As Exception
          Return ""
        End Try
      End Get
      Set(ByVal value As String)
        _FilePath = value
      End Set
    End Property

    Public ReadOnly Property IconsPath() As String
      Get
        Return Me.EnvironmentPath & cstIconsPath
      End Get
    End Property

    Public ReadOnly Property TimeMachinesPath() As String
      Get
        Return Me.EnvironmentPath & cstTimeMachinePath
      End Get
    End Property

    Public ReadOnly Property ImagesPath() As String
      Get
        Return Me.EnvironmentPath & cstImagesPath
      End Get
    End Property

    ''' <summary>
    ''' Ignores UseExtendedLabel and shows the folder-derived name in both cases.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
      Get
        Return Me.Name
      End Get
    End Property


    ''' <summary>
    ''' Recomputed by ListClasses on every read. Callers that loop over it should read it once.
    ''' </summary>
    Public ReadOnly Property ClassList As SortedList(Of String, VeltaNoClass)
      Get
        Dim Dummy As SortedList(Of String, VeltaNoClass) = Nothing
        Return ListClasses(Nothing, Dummy)
      End Get
    End Property

    ''' <summary>
    ''' Filled from GetSubObjectsCollection on first use and cached afterwards.
    ''' </summary>
    Private ReadOnly Property EnvironmentElementsByID() As VeltaNoDictionary
      Get
        If _EnvironmentElementsByID Is Nothing Then
          _EnvironmentElementsByID = New VeltaNoDictionary
          _EnvironmentElementsByID = Me.GetSubObjectsCollection(Me)
        End If
        Return _EnvironmentElementsByID
      End Get
    End Property

    ''' <summary>
    ''' Built once from the direct children, keyed by rule name. A duplicate rule name makes Add
    ''' raise an ArgumentException.
    ''' </summary>
    Public ReadOnly Property CardinalityRules As SortedList(Of String, VeltaNoCardinalityRule)
      Get
        If _CashedCardinalityRules Is Nothing Then
          _CashedCardinalityRules = New SortedList(Of String, VeltaNoCardinalityRule)
          For Each CurrentVeltaNoBaseObject As VeltaNoBaseObject In Me.Children.List
            Dim CurrentVeltaNoObject As VeltaNoObject = CurrentVeltaNoBaseObject
            If VeltaNoObject.VeltaNoTypeTest(CurrentVeltaNoObject, GetType(VeltaNoCardinalityRule)) Then
              Dim CurrentVeltaNoCardinalityRule As VeltaNoCardinalityRule = CurrentVeltaNoObject
              _CashedCardinalityRules.Add(CurrentVeltaNoCardinalityRule.Name, CurrentVeltaNoCardinalityRule)
            End If
          Next
        End If
        Return _CashedCardinalityRules
      End Get
    End Property

    ''' <summary>
    ''' Parses the "Grid step" setting with CInt on first read and caches the result, so the default
    ''' "300" yields 300. The setter writes the string back and clears the flag, so the next read
    ''' parses it again.
    ''' </summary>
    Public Property GridStep() As Integer
      'contains the main grid step
      Get
        If Not _GridStepCashed Then
          _CashedGridStep = CInt(Me.GetSettingByName("Grid step").Value(True))
          _GridStepCashed = True
        End If
        Return _CashedGridStep
      End Get
      Set(ByVal value As Integer)
        Me.GetSettingByName("Grid step").Value(True) = value.ToString
        _GridStepCashed = False
      End Set
    End Property

    ''' <summary>
    ''' Follows the same caching pattern as GridStep, but backed by the "Sub-grid step" setting,
    ''' which defaults to 4.
    ''' </summary>
    Public Property SubGridDevider() As Integer
      'contains the sub - grid devider
      Get
        If Not _SubGridDeviderCashed Then
          _CashedSubGridDevider = CInt(Me.GetSettingByName("Sub-grid step").Value(True))
          _SubGridDeviderCashed = True
        End If
        Return _CashedSubGridDevider
      End Get
      Set(ByVal value As Integer)
        Me.GetSettingByName("Sub-grid step").Value(True) = value.ToString
        _SubGridDeviderCashed = False
      End Set
    End Property

    ''' <summary>
    ''' Follows the same caching pattern, backed by "Multi-phase spacing", which defaults to 2. A
    ''' value that CInt cannot convert raises on the first read after a reset.
    ''' </summary>
    Public Property MultiPhaseSpacing() As Integer
      Get
        If Not _MultiPhaseSpacingCashed Then
          _CashedMultiPhaseSpacing = CInt((Me.GetSettingByName("Multi-phase spacing").Value(True)))
          _MultiPhaseSpacingCashed = True
        End If
        Return _CashedMultiPhaseSpacing
      End Get
      Set(ByVal value As Integer)
        Me.GetSettingByName("Multi-phase spacing").Value(True) = value.ToString
        _MultiPhaseSpacingCashed = False
      End Set
    End Property

    Public Overrides ReadOnly Property IconName() As String
      Get
        Return "EnvironmentSmall"
      End Get
    End Property

    ''' <summary>
    ''' Returns the default query of the system query folder that GetSystemQueryFolderForObject
    ''' finds for the environment. If there is no folder, or the lookup raises any exception, the
    ''' result is Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property DefaultQuery() As VeltaNoExplorerQuery
      Get
        Try
          Dim VeltaNoSystemQueryFolderObject As VeltaNoSystemQueryFolder = Me.GetSystemQueryFolderForObject(Me)
          If VeltaNoSystemQueryFolderObject IsNot Nothing Then
            Return VeltaNoSystemQueryFolderObject.DefaultQuery
          Else
            Return Nothing
          End If
        Catch ex As Exception
          Return Nothing
        End Try
      End Get
    End Property

  End Class
