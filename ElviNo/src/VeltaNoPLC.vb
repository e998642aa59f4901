' Models a PLC as a work object whose children include modules, couplers, accessories and
' sub-PLCs, and answers queries by filtering those children into module, coupler and accessory
' lists. Modules are listed through a lazily built cache, _CashedChildrenModules, which
' ResetCashedValues clears; VeltaNoPLCModule.DeleteObject calls that reset on its parent PLC so
' the list is rebuilt on next read. Ribbon calls add modules by class name,
' TransfertPertinentChildrenToNewPart moves sub-PLCs and modules to another PLC by cut and paste,
' and couplers are kept out of the elements handed to layout.
Imports WW.Cad.Model
Imports System.Math
Imports System.Windows.Forms

Public Class VeltaNoPLC
    Inherits VeltaNoWorkObject

#Region "New"
    ''' <summary>
    ''' Blank-creation constructor: only passes the flag to the base and raises no child-added
    ''' event.
    ''' </summary>
    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' When the base constructor flags CreationError the constructor stops before notifying the
    ''' parent; when FromDerivedClass is True the child-added event is not raised here either.
    ''' </summary>
    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal ClassName As String = "PLC",
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly])
        If CreationError Then Exit Sub
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub
#End Region

#Region "Children modules"
    ''' <summary>
    ''' Nothing means the module list has not been built yet or was cleared by ResetCashedValues.
    ''' </summary>
    Private _CashedChildrenModules As VeltaNoDictionary
    Public ReadOnly Property ChildrenModules As VeltaNoDictionary
        Get
            ' Built once from ChildrenWorkObjects and then reused, so a child added later only
            ' shows up after ResetCashedValues has set the field back to Nothing.
            If _CashedChildrenModules Is Nothing Then
                _CashedChildrenModules = New VeltaNoDictionary
                ' Only VeltaNoPLCModule children are kept; couplers, accessories and sub-PLCs
                ' are left out.
                For Each LinkedWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
                    Dim PLCModule = TryCast(LinkedWorkObject, VeltaNoPLCModule)
                    If PLCModule IsNot Nothing Then
                        _CashedChildrenModules.Add(PLCModule)
                    End If
                Next
            End If
            Return _CashedChildrenModules
        End Get
    End Property
#End Region

#Region "Parent PLC"
    Public ReadOnly Property ParentPLC As VeltaNoPLC
        Get
            ' Nothing when this PLC's parent is not itself a PLC.
            Return TryCast(Me.Parent, VeltaNoPLC)
        End Get
    End Property
#End Region
#Region "Get IOs"

    ''' <summary>
    ''' Copies the cached modules into a plain list, since query results take a List(Of
    ''' VeltaNoObject).
    ''' </summary>
    Private Function GetModules() As List(Of VeltaNoObject)
        Dim List As New List(Of VeltaNoObject)
        For Each PLCModule As VeltaNoPLCModule In ChildrenModules.List
            List.Add(PLCModule)
        Next
        Return List
    End Function

#End Region

#Region "Queries"
    ''' <summary>
    ''' BaseQuery is matched against upper-case names, for example "GetAllIOs".ToUpper gives
    ''' "GETALLIOS"; any name not listed here goes to the base implementation.
    ''' </summary>
    Public Overrides Function EvaluateQuery(ByVal BaseQuery As String, ByVal QueryParameters As VeltaNoQueryParameters, ByVal QueryResult As VeltaNoQueryResult) As VeltaNoQueryResult
        Dim PartList As New List(Of VeltaNoObject)

        Select Case BaseQuery
            Case "GETIOS", "GetAllIOs".ToUpper
                ' Both GETIOS and GETALLIOS give the same result, from the inherited GetAllIOs
                ' with the "I-O" argument.
                QueryResult.ResultList = GetAllIOs("I-O")
            Case "GETMODULES"
                QueryResult.ResultList = GetModules()
            Case "GetPLCElements".ToUpper
                QueryResult.ResultList = GetPLCElements()
            Case "GetExtendedModules".ToUpper
                QueryResult.ResultList = GetExtendedModules()
            Case Else
                QueryResult = MyBase.EvaluateQuery(BaseQuery, QueryParameters, QueryResult)
        End Select
        Return QueryResult
    End Function

    ''' <summary>
    ''' Like ChildrenModules but also keeps children whose class is or derives from "PLC Coupler",
    ''' in ChildrenWorkObjects order, and builds a fresh list on each call.
    ''' </summary>
    Private Function GetExtendedModules() As List(Of VeltaNoObject)
        Dim PartList = New List(Of VeltaNoObject)
        For Each LinkedWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim PLCModule = TryCast(LinkedWorkObject, VeltaNoPLCModule)
            If PLCModule IsNot Nothing OrElse LinkedWorkObject.Class.IsSubClassOf("PLC Coupler", True) Then
                PartList.Add(LinkedWorkObject)
            End If
        Next
        Return PartList

    End Function
    ''' <summary>
    ''' Widens GetExtendedModules with children of the "Accessory" class family, so modules,
    ''' accessories and couplers come back together.
    ''' </summary>
    Private Function GetPLCElements() As List(Of VeltaNoObject)
        Dim PartList = New List(Of VeltaNoObject)
        For Each LinkedWorkObject As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim PLCModule = TryCast(LinkedWorkObject, VeltaNoPLCModule)
            If PLCModule IsNot Nothing OrElse LinkedWorkObject.Class.IsSubClassOf("Accessory", True) _
            OrElse LinkedWorkObject.Class.IsSubClassOf("PLC Coupler", True) Then
                PartList.Add(LinkedWorkObject)
            End If
        Next
        Return PartList

    End Function

    ''' <summary>
    ''' Flattens the connection ports of each group in ChildrenGenericChannels into one list, group
    ''' by group.
    ''' </summary>
    Private Function GetConnectionPortsPerChannels() As List(Of VeltaNoObject)
        Dim PartList = New List(Of VeltaNoObject)
        For Each ConnectionPortGroup As VeltaNoConnectionPortGroup In ChildrenGenericChannels.List
            For Each ConnectionPort As VeltaNoConnectionPort In ConnectionPortGroup.GroupedConnectionPorts.List
                PartList.Add(ConnectionPort)
            Next

        Next
        Return PartList
    End Function
#End Region
#Region "Ribbon actions"

    ''' <summary>
    ''' The four add-module calls each create a module of the matching class and exit, so the base
    ''' never sees them; every other call falls through to the base.
    ''' </summary>
    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem, Optional ByVal MultiItems As Boolean = False)
        Select Case RibbonItem.FunctionCall
            Case cstAddDOModule
                AddModule("DO Module")
                Exit Sub
            Case cstAddDIModule
                AddModule("DI Module")
                Exit Sub
            Case cstAddAOModule
                AddModule("AO Module")
                Exit Sub

            Case cstAddAIModule
                AddModule("AI Module")
                Exit Sub
        End Select
        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
    End Sub
    ''' <summary>
    ''' When the class name is unknown to the environment nothing is created; otherwise the new
    ''' module attaches itself to this PLC through its constructor, which raises ObjectChildAdded on
    ''' it.
    ''' </summary>
    Public Sub AddModule(ByVal PLCModuleClassName As String)
        Dim POModuleClass As VeltaNoClass
        POModuleClass = Environment.GetClassByName(PLCModuleClassName)

        If POModuleClass Is Nothing Then Exit Sub
        Dim PLCModule As New VeltaNoPLCModule(Me, PLCModuleClassName)

    End Sub


#End Region

#Region "Start/stops"
    ''' <summary>
    ''' The module cache is cleared only when the base reset returns True; a False result is passed
    ''' on with the cache left as it is.
    ''' </summary>
    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedChildrenModules = Nothing
        Return True
    End Function
#End Region
#Region "Sub structure"
    ''' <summary>
    ''' The PLC stores no sub-structure of its own: a new, empty dictionary is returned each time.
    ''' </summary>
    Public Overrides Function StoreSubStructure() As VeltaNoDictionary

        Dim SubStructure As New VeltaNoDictionary

        Return SubStructure

    End Function
#End Region
#Region "Get module by name"
    ''' <summary>
    ''' Returns the module with the name ModuleName
    ''' </summary>
    ''' <param name="ModuleName">Name of the module.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetModuleByName(ByVal ModuleName As String) As VeltaNoPLCModule
        ' Work IDs are compared trimmed and upper-cased, so " di1 " finds a module whose ID is
        ' "DI1"; the first match is returned, and Nothing when there is none.
        For Each PLCModule As VeltaNoPLCModule In ChildrenModules.List
            If PLCModule.WorkIDProperty.GetValue(PLCModule, True).Trim.ToUpper = ModuleName.Trim.ToUpper Then Return PLCModule
        Next
        Return Nothing
    End Function

#End Region
#Region "Paste parents"


    ''' <summary>
    ''' Prefers the root work object of the primary paste parent, falling back to the base when
    ''' there is no primary parent or it has no root work object.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        'We take the root paste parent as secondary one.

        If PrimaryPasteParent IsNot Nothing AndAlso PrimaryPasteParent.RootWorkObject IsNot Nothing Then Return PrimaryPasteParent.RootWorkObject
        Return MyBase.GetSecondaryPasteParent(PrimaryPasteParent)
    End Function
    ''' <summary>
    ''' Moves sub-PLCs and modules, but not couplers or accessories, under NewPart; nothing happens
    ''' when NewPart is not a PLC.
    ''' </summary>
    Public Overrides Sub TransfertPertinentChildrenToNewPart(ByVal NewPart As VeltaNoWorkObject)
        Dim PLCToTransfer = TryCast(NewPart, VeltaNoPLC)
        If PLCToTransfer Is Nothing Then Exit Sub

        ' Items are collected first so that cutting them does not alter ChildrenWorkObjects while
        ' it is being enumerated.
        Dim ItemsDictionnary As New VeltaNoDictionary
        For Each Item As VeltaNoWorkObject In ChildrenWorkObjects.List
            Dim SubPLC = TryCast(Item, VeltaNoPLC)
            Dim SubPLCModule = TryCast(Item, VeltaNoPLCModule)
            If SubPLC IsNot Nothing OrElse SubPLCModule IsNot Nothing Then
                ItemsDictionnary.Add(Item)
            End If
        Next
        For Each Item As VeltaNoWorkObject In ItemsDictionnary.List
            ' Each cut is followed at once by a paste into the target PLC, so items move one at a
            ' time.
            Item.Cut(True, False, False)
            PLCToTransfer.Paste(True, False, False, Nothing)
        Next

    End Sub

#End Region
    ''' <summary>
    ''' Takes the base list of sub-elements and drops every coupler, caching the result in
    ''' _CashedSubElementsToLayout.
    ''' </summary>
    Public Overrides ReadOnly Property SubElementsToLayout As VeltaNoDictionary
        Get
            If _CashedSubElementsToLayout Is Nothing Then
                _CashedSubElementsToLayout = MyBase.SubElementsToLayout

                ' Walks backwards so removing an entry does not shift the indexes still to be
                ' visited.
                For i As Integer = _CashedSubElementsToLayout.Count - 1 To 0 Step -1
                    Dim Coupler = TryCast(_CashedSubElementsToLayout.List(i), VeltaNoWorkObject)
                    If Coupler IsNot Nothing Then
                        If Coupler.Class IsNot Nothing Then
                            If Coupler.Class.IsSubClassOf("PLC Coupler", True) Then
                                _CashedSubElementsToLayout.Remove(Coupler)
                            End If
                        End If
                    End If
                Next
            End If
            Return _CashedSubElementsToLayout
        End Get
    End Property
End Class
