' Collects objects related to a work object into lists that queries can use: components, wires,
' cables, sheets, folders, layouts, IOs and parts. It also derives strings such as column, row,
' sheet, index, order number and location names. Several getters key objects by displayed label in
' a VeltaNoSortedDictionary and copy its List order into a List(Of VeltaNoObject). Some getters
' record the folders, systems or locations they pass through in the shared
' VeltaNoObject.QueryIntermediaryObjects. GetAllSheets keeps its result in the _Cashed fields and
' reuses it until either the sheet list or the folder-and-sheet list is set back to Nothing.
Option Strict Off
Imports System.Drawing.Drawing2D
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports System.Collections

Partial Public Class VeltaNoWorkObject
    Inherits VeltaNoObject

    ''' <summary>
    ''' Keys every component in AllComponents by its DisplayedLabelV2 text, built with "-" as
    ''' separator, in a VeltaNoSortedDictionary, then copies the dictionary's List order into the
    ''' plain list shape the other getters return.
    ''' </summary>
    Private Function GetAllComponents() As List(Of VeltaNoObject)
        Dim SortedDictionnary As New VeltaNoSortedDictionary
        For Each wf As VeltaNoWorkObject In Me.AllComponents.List
            SortedDictionnary.Add(wf.DisplayedLabelV2(Nothing, True, "-"), wf)
        Next
        Dim AllComps As New List(Of VeltaNoObject)
        For Each wf As VeltaNoWorkObject In SortedDictionnary.List
            AllComps.Add(wf)
        Next
        Return AllComps
    End Function

    ''' <summary>
    ''' Looks only at direct children. The empty first Case must stay first so that IsSubClassOf is
    ''' never called on a missing class. Components and systems are keyed by DisplayedLabel, not
    ''' DisplayedLabelV2 as in GetAllComponents.
    ''' </summary>
    Private Function GetAllComponentsAndSubSystems() As List(Of VeltaNoObject)
        Dim SortedDictionnary As New VeltaNoSortedDictionary
        For Each wf As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            Select Case True
                Case wf.Class Is Nothing

                Case wf.Class.IsSubClassOf("Component")
                    SortedDictionnary.Add(wf.DisplayedLabel(), wf)
                Case wf.Class.IsSubClassOf("System")
                    SortedDictionnary.Add(wf.DisplayedLabel(), wf)
            End Select
        Next
        Dim AllComps As New List(Of VeltaNoObject)
        For Each wf As VeltaNoWorkObject In SortedDictionnary.List
            AllComps.Add(wf)
        Next
        Return AllComps
    End Function
    Public Overridable Function GetAllWires() As List(Of VeltaNoObject)
        Dim AllWires As New List(Of VeltaNoObject)
        Dim SortedDictionnary As New VeltaNoSortedDictionary
        ' GetAllWorkObjects with its defaults gives the descendants whose class is a subclass of
        ' "Root class", without Me itself.
        For Each wf As VeltaNoWorkObject In GetAllWorkObjects.ToList
            Dim Wire As VeltaNoWire = TryCast(wf, VeltaNoWire)
            Select Case True
                ' Select Case True takes the first match, so an object that is both a "Single
                ' wire" and a VeltaNoWire is added only once.
                Case wf.Class IsNot Nothing AndAlso wf.Class.IsSubClassOf("Single wire")
                    SortedDictionnary.Add(wf.DisplayedLabelV2(Nothing, True, "-"), wf)
                Case Wire IsNot Nothing
                    SortedDictionnary.Add(Wire.DisplayedLabelV2(Nothing, True, "-"), Wire)
            End Select
        Next
        For Each wf As VeltaNoWorkObject In SortedDictionnary.List
            AllWires.Add(wf)
        Next
        Return AllWires
    End Function

    ''' <summary>
    ''' Starts at Parent, not Me, so Me is never returned even when it is a system. Gives a one-item
    ''' list holding the nearest VeltaNoSystem ancestor, or an empty list when the chain ends
    ''' without one.
    ''' </summary>
    Private Function GetParentSystem() As List(Of VeltaNoObject)
        Dim Systems As New List(Of VeltaNoObject)
        Dim Elt As VeltaNoObject = Me.Parent
        Do While Elt IsNot Nothing
            Dim ElementSystem As VeltaNoSystem = TryCast(Elt, VeltaNoSystem)
            If ElementSystem IsNot Nothing Then
                Systems.Add(ElementSystem)
                Return Systems
            End If
            Elt = Elt.Parent
        Loop
        Return Systems
    End Function
    ''' <summary>
    ''' Takes the cables among the direct children. For each child system it recurses into that
    ''' system's GetAllCables, so cables under systems at any depth are gathered, in child order.
    ''' Cables under other kinds of children are not visited. A child that is both a cable and a
    ''' system goes only under the Cable case.
    ''' </summary>
    Public Function GetAllCables() As List(Of VeltaNoObject)
        Dim AllCables As New List(Of VeltaNoObject)
        For Each wf As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
            Dim Cable As VeltaNoCable = TryCast(wf, VeltaNoCable)
            Dim System As VeltaNoSystem = TryCast(wf, VeltaNoSystem)
            Select Case True
                Case Cable IsNot Nothing
                    AllCables.Add(Cable)
                Case System IsNot Nothing
                    AllCables.AddRange(System.GetAllCables())
            End Select
        Next
        Return AllCables
    End Function

    ''' <summary>
    ''' Every item from GetAllIOs must be a VeltaNoPLCIO, or the loop throws. An IO counts as unused
    ''' when it has no linked connection point groups.
    ''' </summary>
    Private Function GetUnusedIOs() As List(Of VeltaNoObject)
        Dim UnusedIOs As New List(Of VeltaNoObject)
        For Each wf As VeltaNoPLCIO In Me.GetAllIOs("I-O")
            If wf.LinkedConnectionPointGroups.Count = 0 Then
                UnusedIOs.Add(wf)
            End If
        Next
        Return UnusedIOs
    End Function

    Public Overridable Function GetGraphicalRepresentations() As List(Of VeltaNoObject)
        Dim GraphicalRepresentations As New List(Of VeltaNoObject)
        ' Any exception, including a cast failure on a navigation object that is not a
        ' VeltaNoGraphicalElement, gives an empty list rather than a partial one.
        Try
            For Each wf As VeltaNoGraphicalElement In NavigationObjects.List
                GraphicalRepresentations.Add(wf)
            Next
        Catch ex As Exception
            GraphicalRepresentations = New List(Of VeltaNoObject)
        End Try

        Return GraphicalRepresentations

    End Function
    ''' <summary>
    ''' Holds work objects, not graphics: the direct children whose class is a subclass of "Project"
    ''' or "System". Any exception gives an empty list.
    ''' </summary>
    Private Function GetSubSystems() As List(Of VeltaNoObject)
        Dim GraphicalRepresentations As New List(Of VeltaNoObject)
        Try
            For Each wf As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                If wf.Class IsNot Nothing AndAlso (wf.Class.IsSubClassOf("Project") OrElse wf.Class.IsSubClassOf("System")) Then
                    GraphicalRepresentations.Add(wf)
                End If

            Next
        Catch ex As Exception
            GraphicalRepresentations = New List(Of VeltaNoObject)
        End Try

        Return GraphicalRepresentations

    End Function
    ''' <summary>
    ''' Wraps TopMostComponent in a one-item list. The list is empty when the property is Nothing or
    ''' when reading it throws.
    ''' </summary>
    Private Function GetTopMostComponent() As List(Of VeltaNoObject)
        Dim TopMostComponentList As New List(Of VeltaNoObject)
        Try
            If TopMostComponent IsNot Nothing Then
                TopMostComponentList.Add(TopMostComponent)
            End If
        Catch ex As Exception
            TopMostComponentList = New List(Of VeltaNoObject)
        End Try

        Return TopMostComponentList

    End Function
    ''' <summary>
    ''' The column comes from whichever linked work block SortGraphicalElementsByPositionOnSheet
    ''' puts first. With no linked blocks the result is an empty string rather than an error.
    ''' </summary>
    Public Overridable Function GetColumnNumber(QueryParameters As VeltaNoQueryParameters) As String

        If LinkedWorkBlocks.Count = 0 Then
            Return ""
        End If
        Dim GraphicalElements As New List(Of VeltaNoGraphicalObject)
        For Each wf As VeltaNoWorkBlock In LinkedWorkBlocks.List
            GraphicalElements.Add(wf)
        Next

        Dim SortedGraphicalElements As List(Of VeltaNoGraphicalObject) = VeltaNoGraphicalObject.SortGraphicalElementsByPositionOnSheet(GraphicalElements)
        Dim GraphicalElement As VeltaNoGraphicalObject = SortedGraphicalElements(0)
        Return GraphicalElement.GetColumnNumber(QueryParameters)

    End Function

    ''' <summary>
    ''' Picks the block the same way GetColumnNumber does, so for the same linked blocks the row and
    ''' the column describe one block.
    ''' </summary>
    Public Overridable Function GetRowNumber(QueryParameters As VeltaNoQueryParameters) As String
        If LinkedWorkBlocks.Count = 0 Then
            Return ""
        End If
        Dim GraphicalElements As New List(Of VeltaNoGraphicalObject)
        For Each wf As VeltaNoWorkBlock In LinkedWorkBlocks.List
            GraphicalElements.Add(wf)
        Next

        Dim SortedGraphicalElements As List(Of VeltaNoGraphicalObject) = VeltaNoGraphicalObject.SortGraphicalElementsByPositionOnSheet(GraphicalElements)
        Dim GraphicalElement As VeltaNoGraphicalObject = SortedGraphicalElements(0)
        Return GraphicalElement.GetRowNumber(QueryParameters)

    End Function
    ''' <summary>
    ''' Uses a different sort, by global graphical position, and skips work blocks whose
    ''' RepresentationBlock is True. For example, with sorted [A (representation), B (not
    ''' representation)] the sheet number comes from B. If every block is a representation block,
    ''' the result is an empty string.
    ''' </summary>
    Public Overridable Function GetSheetNumber(QueryParameters As VeltaNoQueryParameters) As String
        If LinkedWorkBlocks.Count = 0 Then
            Return ""
        End If
        Dim SortedGraphicalElements As VeltaNoDictionary = VeltaNoGraphicalObject.SortGraphicalObjectsBasedOnGlobalGraphicalPosition(LinkedWorkBlocks)
        For Each Item As VeltaNoGraphicalElement In SortedGraphicalElements.List
            Dim WorkBlock As VeltaNoWorkBlock = TryCast(Item, VeltaNoWorkBlock)
            Select Case True

                ' This case must come before the RepresentationBlock test so that the property is
                ' never read on Nothing.
                Case WorkBlock Is Nothing
                    Return Item.GetSheetNumber(QueryParameters)

                Case WorkBlock.RepresentationBlock = False
                    Return Item.GetSheetNumber(QueryParameters)

            End Select
        Next
        Return ""

    End Function
    ''' <summary>
    ''' Builds a newline-separated list of distinct location names from the trimmed names of the
    ''' child locations and the trimmed, non-blank RequiredLocationForConnectedItem of every IO.
    ''' </summary>
    Public Function GetAvailableLocationNamesForIO() As String
        Dim locations As New SortedList(Of String, String)

        For Each l As VeltaNoLocation In Me.ChildrenLocations.List
            Dim loc As String = l.Name.Trim()
            ' SortedList.Add throws on a duplicate key, hence the ContainsKey checks. The key
            ' order also sets the output order. For example, child names "B " and "A" plus an IO
            ' needing "A" give "A" then "B".
            If Not locations.ContainsKey(loc) Then
                locations.Add(loc, loc)
            End If
        Next

        Dim objs As List(Of VeltaNoObject) = Me.GetAllIOs("I-O")
        For Each i As VeltaNoPLCIO In objs
            Dim loc As String = i.RequiredLocationForConnectedItem.Trim()
            If Not loc = "" Then
                If Not locations.ContainsKey(loc) Then
                    locations.Add(loc, loc)
                End If
            End If
        Next

        Dim lstLocations As String = ""
        For Each keyvaluepair As KeyValuePair(Of String, String) In locations
            ' Puts a newline only between entries, so the text has no leading or trailing line
            ' break.
            If Not lstLocations = "" Then
                lstLocations += vbNewLine
            End If
            lstLocations += keyvaluepair.Value
        Next

        Return lstLocations
    End Function
    ''' <summary>
    ''' Flattens the grouped connection ports of each child generic channel into one list, in
    ''' channel order and then port order.
    ''' </summary>
    Private Function GetConnectionPortsPerChannels() As List(Of VeltaNoObject)
        Dim AllConnectionPortGroups As New List(Of VeltaNoObject)
        For Each Channels As VeltaNoConnectionPortGroup In Me.ChildrenGenericChannels.List
            For Each CPG As VeltaNoConnectionPort In Channels.GroupedConnectionPorts.List
                AllConnectionPortGroups.Add(CPG)
            Next
        Next
        Return AllConnectionPortGroups
    End Function
    ''' <summary>
    ''' Returns FirstLayoutBlock as a one-item list only when at least one child layout exists,
    ''' otherwise an empty list.
    ''' </summary>
    Private Function GetFirstLayoutBlock() As List(Of VeltaNoObject)
        Dim AllLayouts As New List(Of VeltaNoObject)
        If ChildrenLayouts.Count > 0 Then
            AllLayouts.Add(FirstLayoutBlock)
        End If
        Return AllLayouts

    End Function
    ''' <summary>
    ''' Gathers the layout blocks of every location found among AllWorkObjects.
    ''' </summary>
    Protected Overridable Function GetLocationsLayouts() As List(Of VeltaNoObject)
        Dim AllLayouts As New List(Of VeltaNoObject)
        Dim AllVeltaNoObjects As VeltaNoDictionary = Me.AllWorkObjects()
        For Each item As VeltaNoWorkObject In AllVeltaNoObjects.List
            Dim Location As VeltaNoLocation = TryCast(item, VeltaNoLocation)
            If Location IsNot Nothing Then
                For Each Layout As VeltaNoLayoutBlock In Location.ChildrenLayouts.List
                    AllLayouts.Add(Layout)
                Next
                ' Each location visited is also recorded as an intermediary object. When the
                ' shared collection is Nothing, this recording is skipped and the layouts are
                ' still returned.
                If VeltaNoObject.QueryIntermediaryObjects IsNot Nothing Then
                    VeltaNoObject.QueryIntermediaryObjects.Add(Location, "")
                End If

            End If
        Next
        Return AllLayouts
    End Function
    ''' <summary>
    ''' Unlike GetGraphicalRepresentations, this has no Try, so a navigation object that is not a
    ''' VeltaNoGraphicalElement makes the cast throw to the caller.
    ''' </summary>
    Private Function GetNavigationObjects() As List(Of VeltaNoObject)
        Dim AllNavigationObjects As New List(Of VeltaNoObject)
        For Each wf As VeltaNoGraphicalElement In NavigationObjects.List
            AllNavigationObjects.Add(wf)
        Next
        Return AllNavigationObjects

    End Function
    ''' <summary>
    ''' For each object from GetSubWorkObjectCollection(Nothing), takes the LayoutInstance of each
    ''' child layout block and skips layout blocks that have no instance.
    ''' </summary>
    Private Function GetLayedOutElements() As List(Of VeltaNoObject)
        Dim VeltaNoLayoutInstances As New List(Of VeltaNoObject)
        For Each wf As VeltaNoWorkObject In Me.GetSubWorkObjectCollection(Nothing).List
            If wf.ChildrenLayouts.Count > 0 Then
                For Each lay As VeltaNoLayoutBlock In wf.ChildrenLayouts.List
                    If lay.LayoutInstance IsNot Nothing Then
                        VeltaNoLayoutInstances.Add(lay.LayoutInstance)
                    End If
                Next
            End If
        Next
        Return VeltaNoLayoutInstances
    End Function
    Private Function GetFirstElementWithIDUp() As List(Of VeltaNoObject)
        Dim AllWorkIDs As New List(Of VeltaNoObject)
        ' The stricter search (an ancestor with a quantity definition too) gives the object, so
        ' it can be a higher ancestor than the ID-only search finds.
        Dim FirstWithID As VeltaNoWorkObject = FirstWorkFieldObjectWithIDUp(False)
        ' Gives an empty list when no ancestor matches.
        If FirstWithID IsNot Nothing Then
            AllWorkIDs.Add(FirstWithID)
        End If
        Return AllWorkIDs

    End Function

    ''' <summary>
    ''' Walks up from Me through ParentWorkObject. It stops at the first object with a
    ''' WorkIDProperty. When IDOnly is False, that object must also have a
    ''' QuantityPropertyDefinition.
    ''' </summary>
    Public Function FirstWorkFieldObjectWithIDUp(Optional IDOnly As Boolean = True) As VeltaNoWorkObject
        Dim WorkObject As VeltaNoWorkObject = Me
        Do
            If WorkObject.WorkIDProperty IsNot Nothing AndAlso (IDOnly OrElse WorkObject.QuantityPropertyDefinition IsNot Nothing) Then
                Exit Do
            End If
            ' When the top is reached without a match, the loop ends on the topmost object. The
            ' test below returns that object whenever it has a WorkIDProperty, even without a
            ' quantity definition. Example: with IDOnly False, Me (no ID), then P (ID, no
            ' quantity), then root R (ID, no quantity): P is passed over and R is returned.
            If WorkObject.ParentWorkObject Is Nothing Then
                Exit Do
            End If
            WorkObject = WorkObject.ParentWorkObject
        Loop
        If WorkObject.WorkIDProperty IsNot Nothing Then
            Return WorkObject
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' On the first call, or after either cache field is Nothing, builds both caches from
    ''' GetFoldersAndSheets(True). Sheets go to _CashedAllSheets. Every listed folder, sheet, system
    ''' and grouping goes to the intermediary list. Later calls reuse these lists, so structure
    ''' changes are not seen until the fields are cleared.
    ''' </summary>
    Public Function GetAllSheets(Optional FromEvaluateQuery As Boolean = True) As List(Of VeltaNoObject)

        If _CashedAllSheets Is Nothing OrElse _CashedAllFoldersAndSheets Is Nothing Then
            _CashedAllFoldersAndSheets = GetFoldersAndSheets(True)
            _CashedAllSheets = New List(Of VeltaNoObject)
            _CashedGetAllSheetsIntermediaryObjects = New List(Of VeltaNoObject)
            For Each VeltaNoObj As VeltaNoObject In _CashedAllFoldersAndSheets
                Dim Sheet As VeltaNoSheet = TryCast(VeltaNoObj, VeltaNoSheet)
                If Sheet IsNot Nothing Then
                    _CashedAllSheets.Add(Sheet)
                End If
                _CashedGetAllSheetsIntermediaryObjects.Add(VeltaNoObj)
            Next
        End If

        ' When FromEvaluateQuery is True, every cached intermediary object is added to the shared
        ' QueryIntermediaryObjects. There is no Nothing check here, so that collection must be set
        ' before the call.
        If FromEvaluateQuery Then

            For Each f As VeltaNoObject In _CashedGetAllSheetsIntermediaryObjects
                VeltaNoObject.QueryIntermediaryObjects.Add(f, "")
            Next
        End If

        ' Returns a new list so that callers can change it without changing the cache.
        Return New List(Of VeltaNoObject)(_CashedAllSheets)

    End Function

    ''' <summary>
    ''' Keeps only the folders. GetFoldersAndSheets builds a new list on each call, so removing
    ''' items here does not touch the GetAllSheets cache.
    ''' </summary>
    Private Function GetAllFolders() As List(Of VeltaNoObject)
        Dim AllTheFoldersAndSheets As List(Of VeltaNoObject) = GetFoldersAndSheets(True)
        ' Walks backwards so that each removal shifts only items that have already been visited.
        For nindex = AllTheFoldersAndSheets.Count - 1 To 0 Step -1
            Dim Folder As VeltaNoFolder = TryCast(AllTheFoldersAndSheets(nindex), VeltaNoFolder)
            If Folder Is Nothing Then
                AllTheFoldersAndSheets.Remove(AllTheFoldersAndSheets(nindex))
            End If
        Next
        Return AllTheFoldersAndSheets

    End Function

    ''' <summary>
    ''' Keeps the descendants, and Me when IncludeItself is True, whose class is a subclass of
    ''' ClassName. With the default "Root class", this gives the descendants of that class.
    ''' </summary>
    Private Function GetAllWorkObjects(Optional ClassName As String = "Root class", Optional IncludeItself As Boolean = False) As List(Of VeltaNoObject)
        Dim AllSpecificClasses As New List(Of VeltaNoObject)
        For Each wf As VeltaNoWorkObject In AllWorkObjects(Nothing, IncludeItself).List
            If wf.Class.IsSubClassOf(ClassName) Then
                AllSpecificClasses.Add(wf)
            End If
        Next
        Return AllSpecificClasses
    End Function

    ''' <summary>
    ''' A non-blank stored order number always wins. Otherwise, when the work ID value contains the
    ''' class Root, the text after the first occurrence of Root is used. Example: ID "PRJ-MOT-015"
    ''' and Root "MOT-" give IndexOf 4, then Substring(4 + 4), which is "015". If Root is blank or
    ''' not found, the stored value is returned untrimmed.
    ''' </summary>
    Private Function GetOrderNumber() As String
        Dim OrderNb As String = StoredOrderNumber
        If OrderNb.Trim() = "" AndAlso WorkIDProperty IsNot Nothing AndAlso Not WorkIDProperty.GetValue(Me, True).Trim() = "" Then
            Dim root As String = Me.Class.Root
            If Not root.Trim() = "" AndAlso WorkIDProperty.GetValue(Me, True).Contains(root) Then
                Dim indx As Integer = WorkIDProperty.GetValue(Me, True).IndexOf(root)
                OrderNb = WorkIDProperty.GetValue(Me, True).Substring(indx + root.Length)
            End If
        End If
        Return OrderNb
    End Function

    ''' <summary>
    ''' One list is passed down through the recursion and returned, so nested folders and systems
    ''' add to the caller's list. Folders and systems are listed before their own contents, while
    ''' graphical groupings are listed without looking inside them.
    ''' </summary>
    Public Function GetFoldersAndSheets(Optional ByVal RecurseFolders As Boolean = False, Optional ByVal AlreadyListedItems As List(Of VeltaNoObject) = Nothing) As List(Of VeltaNoObject)
        If AlreadyListedItems Is Nothing Then
            AlreadyListedItems = New List(Of VeltaNoObject)
        End If
        Try
            For Each wf As VeltaNoWorkObject In Me.ChildrenWorkObjects.List
                ' The first matching case wins, so a class that is a subclass of several names is
                ' handled only as the earliest one. The class Nothing case comes first so that
                ' IsSubClassOf is never called on Nothing. An object whose class matches but whose
                ' .NET type is not the expected one is not listed.
                Select Case True
                    Case wf.Class Is Nothing

                    Case wf.Class.IsSubClassOf("Folder")
                        Dim Folder As VeltaNoFolder = TryCast(wf, VeltaNoFolder)
                        If Not Folder Is Nothing Then
                            AlreadyListedItems.Add(Folder)
                            If RecurseFolders Then
                                AlreadyListedItems = Folder.GetFoldersAndSheets(True, AlreadyListedItems)
                            End If
                        End If
                    Case wf.Class.IsSubClassOf("Sheet")
                        AlreadyListedItems.Add(wf)
                    Case wf.Class.IsSubClassOf("System")
                        Dim GraphicalGrouping As VeltaNoSystem = TryCast(wf, VeltaNoSystem)
                        If Not GraphicalGrouping Is Nothing Then
                            AlreadyListedItems.Add(GraphicalGrouping)
                            If RecurseFolders Then
                                AlreadyListedItems = GraphicalGrouping.GetFoldersAndSheets(True, AlreadyListedItems)
                            End If
                        End If
                    Case wf.Class.IsSubClassOf("Graphical grouping")
                        Dim GraphicalGrouping As VeltaNoGraphicalGrouping = TryCast(wf, VeltaNoGraphicalGrouping)
                        If Not GraphicalGrouping Is Nothing Then
                            AlreadyListedItems.Add(GraphicalGrouping)
                        End If
                End Select
            Next

        Catch ex As Exception


        End Try
        Return AlreadyListedItems
    End Function
    ''' <summary>
    ''' For each object that passes ShouldPartsBeListedInPartsLists, an assembly contributes the
    ''' result of its own GetPartsList in its place. Any other object is added as itself.
    ''' </summary>
    Public Overridable Function GetPartsList() As List(Of VeltaNoObject)
        Dim AllComponents As New List(Of VeltaNoObject)
        For Each wf As VeltaNoWorkObject In Me.AllWorkObjects(Nothing, False, True).List
            If wf.ShouldPartsBeListedInPartsLists Then
                If wf.IsAssembly Then
                    AllComponents.AddRange(wf.GetPartsList)
                Else
                    AllComponents.Add(wf)
                End If
            End If
        Next
        Return AllComponents
    End Function
    ''' <summary>
    ''' Cases are tested in order and the first match returns. A missing catalogue ID, AllowSave
    ''' False or a virtual part exclude an object before any class test. Only the listed part
    ''' classes give True. Graphical groupings and all other classes give False, as does any
    ''' exception.
    ''' </summary>
    Public Overridable Function ShouldPartsBeListedInBOMs(Optional ByVal ForHarness As Boolean = False) As Boolean
        Try
            Select Case True
                Case CatalogueIDProperty Is Nothing
                    Return False

                Case AllowSave = False
                    Return False

                Case VirtualPart = True
                    Return False

                Case Me.Class.IsSubClassOf("Work field classes")
                    Return True

                Case Me.Class.IsSubClassOf("Cable")
                    Return True

                Case Me.Class.IsSubClassOf("Connector pin")
                    Return True

                Case Me.Class.IsSubClassOf("COTS Ethernet cable")
                    Return True

                Case Me.Class.IsSubClassOf("Single wire")
                    Return True

                Case Me.Class.IsSubClassOf("Graphical grouping")
                    Return False

            End Select
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Lists an object when it is not a graphical grouping, has a WorkIDProperty or is an
    ''' Accessory, has a catalogue ID, can be saved and is not virtual. Unlike
    ''' ShouldPartsBeListedInBOMs, there is no list of part classes. Any exception gives False.
    ''' </summary>
    Public Overridable Function ShouldPartsBeListedInPartsLists() As Boolean
        Try
            If Me.Class.IsSubClassOf("Graphical grouping") Then
                Return False
            End If
            If WorkIDProperty IsNot Nothing OrElse Me.Class.IsSubClassOf("Accessory") Then
                If CatalogueIDProperty IsNot Nothing Then
                    If AllowSave Then
                        If VirtualPart = False Then
                            Return True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return False

    End Function
    ''' <summary>
    ''' Counts only the siblings whose class is a subclass of Me's class name, then adds StartIndex.
    ''' Example: children [Motor A, Cable, Motor B (Me)] with StartIndex 1 filter to [A, B], so the
    ''' result is 1 + 1 = "2". If Me is not in the filtered list, IndexOf gives -1 and the result is
    ''' StartIndex - 1.
    ''' </summary>
    Public Function GetIndex(QueryParameters As VeltaNoQueryParameters) As String
        If Me.ParentWorkObject Is Nothing Then
            Return ""
        End If
        Dim WorkObjects As New List(Of VeltaNoWorkObject)
        For Each wf As VeltaNoWorkObject In Me.ParentWorkObject.ChildrenWorkObjects.List
            If wf.Class.IsSubClassOf(Me.Class.Name) Then
                WorkObjects.Add(wf)
            End If
        Next
        Return (WorkObjects.IndexOf(Me) + QueryParameters.StartIndex).ToString()

    End Function
    ''' <summary>
    ''' Keeps every VeltaNoWire in the sub-object collection, in the order of that collection.
    ''' Unlike GetAllWires, it does not key the wires by label.
    ''' </summary>
    Public Overridable Function GetCableWires() As List(Of VeltaNoObject)
        Dim AllWires As New List(Of VeltaNoObject)
        For Each wf As VeltaNoObject In Me.GetSubVeltaNoObjectsCollection(Nothing, False, True).List
            Dim Wire As VeltaNoWire = TryCast(wf, VeltaNoWire)
            If Wire IsNot Nothing Then
                AllWires.Add(Wire)
            End If
        Next
        Return AllWires
    End Function
    ''' <summary>
    ''' Takes the net branches from GetAllNetBranches whose class is a subclass of "Single wire" and
    ''' keys them by DisplayedLabel in a sorted dictionary. The output follows the List order of
    ''' that dictionary.
    ''' </summary>
    Public Overridable Function GetSingleWires() As List(Of VeltaNoObject)
        Dim AllWires As New List(Of VeltaNoObject)
        Dim SortedDictionnary As New VeltaNoSortedDictionary
        For Each NetBranch As VeltaNoNetBranch In GetAllNetBranches().List
            If NetBranch.Class.IsSubClassOf("Single wire") Then
                SortedDictionnary.Add(NetBranch.DisplayedLabel(), NetBranch)
            End If
        Next

        For Each Wire As VeltaNoNetBranch In SortedDictionnary.List
            AllWires.Add(Wire)
        Next
        Return AllWires
    End Function

    ''' <summary>
    ''' Collects the child net branches of every equipotential from GetEquipotentials(Nothing,
    ''' True). It then returns them as reordered by GetListOfSortedWorkObjectsByGraphicalPosition.
    ''' </summary>
    Public Function GetAllNetBranches() As VeltaNoDictionary
        Dim AllNetBranches As New VeltaNoDictionary
        For Each Equipotential As VeltaNoEquipotential In Me.GetEquipotentials(Nothing, True)
            For Each NetBranch As VeltaNoNetBranch In Equipotential.ChildrenNetBranches.List
                AllNetBranches.Add(NetBranch, "")
            Next
        Next
        Return Me.GetListOfSortedWorkObjectsByGraphicalPosition(AllNetBranches)
    End Function
    ''' <summary>
    ''' Returns the terminal strips in SortedListByDisplayedLabel(False) order. Every location is
    ''' also recorded in QueryIntermediaryObjects with no Nothing check, so that collection must be
    ''' set first.
    ''' </summary>
    Public Function GetAllTerminalStrips() As List(Of VeltaNoObject)
        Dim TerminalStrips As New List(Of VeltaNoObject)
        For Each item As VeltaNoTerminalStrip In AllTerminalStrips(Nothing).SortedListByDisplayedLabel(False)
            TerminalStrips.Add(item)
        Next
        Dim AllLocations As VeltaNoDictionary = Me.AllLocations()
        For Each loc As VeltaNoLocation In AllLocations.List
            VeltaNoObject.QueryIntermediaryObjects.Add(loc, "")
        Next
        Return TerminalStrips
    End Function
    ''' <summary>
    ''' Returns the PLCs in the same SortedListByDisplayedLabel(False) order used for terminal
    ''' strips.
    ''' </summary>
    Private Function GetAllPLCs() As List(Of VeltaNoObject)
        Dim AllTerminalStrips As New List(Of VeltaNoObject)
        For Each item As VeltaNoPLC In AllPLCs(Nothing).SortedListByDisplayedLabel(False)
            AllTerminalStrips.Add(item)
        Next
        Return AllTerminalStrips
    End Function
End Class
