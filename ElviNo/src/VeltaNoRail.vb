' Models a rail as a work object whose justification and length are stored as class property
' values and cached in fields after the first read. The Justification getter maps the stored
' string to the RailJustifications enum, and the Length getter parses an integer. Each keeps its
' result until the setter or ResetCashedValues clears the cached definition. Ribbon items set
' justification through ExecuteFunctionCall and SetRailJustification, and
' SetJustificationRibbonItemsStatuses shows the current value back on two ribbon items.
' Value-change events rebuild the ribbon after a justification change and push a new length to the
' first child layout's stretchable instance; EnsureSufficientQuantity keeps the quantity at 1000
' or more.
Imports System.Windows.Forms

Public Class VeltaNoRail
    Inherits VeltaNoWorkObject

    ''' <summary>
    ''' The cached definition doubles as the validity flag for _CashedJustification: while it is
    ''' Nothing the getter rereads the stored value, so clearing it is how the setter and
    ''' ResetCashedValues invalidate the cached enum.
    ''' </summary>
    Private _CashedJustificationPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedJustification As RailJustifications
    ''' <summary>
    ''' Same pattern for Length: Nothing here means _CashedLength must be read and parsed again on
    ''' the next Get.
    ''' </summary>
    Private _CashedLengthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedLength As Integer

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal Parent As VeltaNoObject,
                   Optional ByVal ClassName As String = "Rail",
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing,
                   Optional ByVal IsSystem As Boolean = False,
                   Optional ByVal [ReadOnly] As Boolean = False,
                   Optional ByVal FromDerivedClass As Boolean = False)
        ' Always hands True to the base's last parameter, and raises the child-added event itself
        ' below only when FromDerivedClass is not set, so a derived class can finish its own
        ' set-up before announcing the object.
        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True)

        ' A rail whose base construction failed is never announced to its parent.
        If Me.CreationError Then
            Exit Sub
        End If

        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If
    End Sub

    Enum RailJustifications
        None
        Left
        Right
    End Enum

    Public Property Justification As RailJustifications
        Get
            ' The stored string is read and mapped only on the first access after invalidation: a
            ' stored cstRailRightJustified gives Right, and any string matching neither left nor
            ' right constant gives None.
            If _CashedJustificationPropertyDefinition Is Nothing Then
                _CashedJustificationPropertyDefinition = Me.Class("Justification")
                Dim TempValue As String = _CashedJustificationPropertyDefinition.GetValue(Me)
                Select Case TempValue
                    Case cstRailLeftJustified
                        _CashedJustification = RailJustifications.Left
                    Case cstRailRightJustified
                        _CashedJustification = RailJustifications.Right
                    Case Else
                        _CashedJustification = RailJustifications.None
                End Select
            End If

            Return _CashedJustification
        End Get
        Set(ByVal value As RailJustifications)
            ' Comparing against the getter reads the current value first, so assigning the value
            ' already held writes nothing to the property.
            If value = Me.Justification Then
                Exit Property
            End If

            ' Clearing the cached definition before writing makes the next Get reread the newly
            ' stored string instead of returning the old enum.
            _CashedJustificationPropertyDefinition = Nothing

            Select Case value
                Case RailJustifications.Left
                    Me.Class("Justification").SetValue(Me, cstRailLeftJustified)
                Case RailJustifications.Right
                    Me.Class("Justification").SetValue(Me, cstRailRightJustified)
                ' None, and any other enum value, are stored as cstRailJustifiedNone.
                Case Else
                    Me.Class("Justification").SetValue(Me, cstRailJustifiedNone)
            End Select

        End Set
    End Property

    Public ReadOnly Property ParentLocation As VeltaNoLocation
        Get
            ' Nothing when the rail's parent is not a location.
            Return TryCast(Me.Parent, VeltaNoLocation)
        End Get
    End Property

    Public Property Length As Integer
        Get
            If _CashedLengthPropertyDefinition Is Nothing Then
                _CashedLengthPropertyDefinition = Me.Class("Length")
                Dim TempValue As String = _CashedLengthPropertyDefinition.GetValue(Me)
                ' A stored value that CInt cannot convert, such as empty text, is cached as 0
                ' instead of throwing; a decimal string is rounded by CInt, so "12.5" becomes 12.
                Try
                    _CashedLength = CInt(TempValue)
                Catch ex As Exception
                    _CashedLength = 0
                End Try
            End If

            Return _CashedLength
        End Get
        Set(ByVal value As Integer)
            If value = Me.Length Then
                Exit Property
            End If

            ' Here the cache is cleared after the write rather than before it, as in
            ' Justification; either way the next Get rereads the stored text.
            Me.Class("Length").SetValue(Me, value.ToString)
            _CashedLengthPropertyDefinition = Nothing
        End Set
    End Property

    ''' <summary>
    ''' When the primary paste parent is a layout block belonging to a work object, that work object
    ''' becomes the secondary paste parent; any other case is left to the base.
    ''' </summary>
    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        Dim TempLayout As VeltaNoLayoutBlock = TryCast(PrimaryPasteParent, VeltaNoLayoutBlock)

        If TempLayout IsNot Nothing Then
            If TempLayout.ParentWorkObject IsNot Nothing Then
                Return TempLayout.ParentWorkObject
            End If
        End If

        Return MyBase.GetSecondaryPasteParent(PrimaryPasteParent)
    End Function

    ''' <summary>
    ''' Treats the two items as an exclusive pair: at most one is Active, and None leaves both
    ''' Inactive.
    ''' </summary>
    Public Sub SetJustificationRibbonItemsStatuses(ByVal LeftJustifyItem As VeltaNoRibbonItem, ByVal RightJustifyItem As VeltaNoRibbonItem)
        Select Case Me.Justification
            Case RailJustifications.Left
                LeftJustifyItem.Status = VeltaNoRibbonItem.Statuses.Active
                RightJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
            Case RailJustifications.Right
                LeftJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                RightJustifyItem.Status = VeltaNoRibbonItem.Statuses.Active
            Case Else
                LeftJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
                RightJustifyItem.Status = VeltaNoRibbonItem.Statuses.Inactive
        End Select
    End Sub

    Public Overrides Sub ExecuteFunctionCall(ByVal RibbonItem As VeltaNoRibbonItem,
                                             Optional ByVal MultiItems As Boolean = False)
        ' Only the two justification calls are handled here; every other function call falls
        ' through to the base.
        Select Case RibbonItem.FunctionCall
            Case cstSetRailJustifyLeft, cstSetRailJustifyRight
                Me.SetRailJustification(RibbonItem)
                Exit Sub
        End Select

        MyBase.ExecuteFunctionCall(RibbonItem, MultiItems)
    End Sub

    ''' <summary>
    ''' The item's Status decides the result: an Active left item gives Left and any other status
    ''' gives None, so an inactive toggle clears justification. Any call other than
    ''' cstSetRailJustifyLeft is treated as the right-justify call, which holds because
    ''' ExecuteFunctionCall routes only those two constants here.
    ''' </summary>
    Private Sub SetRailJustification(ByVal RibbonItem As VeltaNoRibbonItem)
        Select Case RibbonItem.FunctionCall
            Case cstSetRailJustifyLeft
                Select Case RibbonItem.Status
                    Case VeltaNoRibbonItem.Statuses.Active
                        Me.Justification = RailJustifications.Left
                    Case Else
                        Me.Justification = RailJustifications.None
                End Select
            Case Else
                Select Case RibbonItem.Status
                    Case VeltaNoRibbonItem.Statuses.Active
                        Me.Justification = RailJustifications.Right
                    Case Else
                        Me.Justification = RailJustifications.None
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Moves the rail into SourceLocation by cut and paste through the session clipboard, and does
    ''' nothing when the rail is already located there.
    ''' </summary>
    Public Overrides Sub Locate(ByVal SourceLocation As VeltaNoLocation)
        If CObj(Me.LocatedIn) Is SourceLocation Then
            Exit Sub
        End If

        ' Clearing before the cut means any earlier clipboard content is gone after the move.
        Session.ClipBoard.Clear()

        Me.Cut()

        SourceLocation.Paste()
    End Sub

    ''' <summary>
    ''' Pushes Length only to the first child layout, and only when its instance is stretchable;
    ''' with no child layouts it returns at once.
    ''' </summary>
    Private Sub SetLengthForFirstLayoutInstance()
        If Me.ChildrenLayouts.Count = 0 Then
            Exit Sub
        End If

        Dim TempLayout As VeltaNoLayoutBlock = TryCast(Me.ChildrenLayouts.List(0), VeltaNoLayoutBlock)

        Dim TempInstance As VeltaNoStretchableLayoutInstance = TryCast(TempLayout.LayoutInstance, VeltaNoStretchableLayoutInstance)
        If TempInstance Is Nothing Then
            Exit Sub
        End If

        TempInstance.SetLength(Me.Length)
    End Sub

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean,
                                                Optional ByRef AlreadyResetObjects As System.Collections.Generic.HashSet(Of String) = Nothing) As Boolean
        ' When the base reset reports False, the rail's own caches are left untouched and Exit
        ' Function returns the default False.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then
            Exit Function
        End If

        _CashedLengthPropertyDefinition = Nothing
        _CashedJustificationPropertyDefinition = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Enforces a minimum quantity of 1000. For example, a quantity of 750 is optionally reported,
    ''' overwritten with "1000", pushed to the first stretchable layout instance, and the function
    ''' returns False. A value of 1000 or more, or no quantity definition, returns True.
    ''' </summary>
    Protected Overrides Function EnsureSufficientQuantity(Optional ByVal DisplayMessage As Boolean = True) As Boolean
        Dim TempResult As Boolean = True

        ' An exception at any step, such as a quantity CInt cannot convert, is swallowed, and the
        ' function then returns True because TempResult is set False only as the last step.
        Try
            If Me.QuantityPropertyDefinition IsNot Nothing Then
                If CInt(Me.QuantityPropertyDefinition.GetValue(Me)) < 1000 Then

                    If DisplayMessage Then
                        ' The limit is shown in the displayed measurement format rather than as
                        ' the raw "1000".
                        Dim DisplayedValue As String = VeltaNoSetting.GetDisplayedValue("1000",
                                                                                       VeltaNoSetting.Types.Measurement)
                        Session.ShowMessage("Rail length can not be shorter than " & DisplayedValue & "!",
                                            MessageBoxButtons.OK,
                                            MessageBoxIcon.Exclamation)
                    End If

                    Me.QuantityPropertyDefinition.SetValue(Me, "1000")

                    Me.SetLengthForFirstLayoutInstance()

                    TempResult = False
                End If
            End If
        Catch ex As Exception
        End Try

        Return TempResult
    End Function

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        ' Base handling always runs first; a call without a ValueHolder stops there, and only
        ' Justification and Length changes get extra work.
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

        If ValueHolder Is Nothing Then
            Exit Sub
        End If

        Select Case ValueHolder.Name
            Case "Justification"
                ' The ribbon is rebuilt only when a UI is active, and it is skipped while the
                ' environment is loading.
                If Session.ActiveUI IsNot Nothing AndAlso
                    VeltaNoEnvironment.EnvironmentLoading = False Then
                    Session.ActiveUI.SetRibbon()
                End If
            Case "Length"

                ' While Point1BeingMoved is set, a length change made during that drag does not
                ' resize the first layout instance again.
                If VeltaNoStretchableLayoutInstance.Point1BeingMoved = False Then
                    Me.SetLengthForFirstLayoutInstance()
                End If

        End Select
    End Sub

End Class
