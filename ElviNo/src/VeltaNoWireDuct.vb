' Represents a wire duct with an integer length read from its class's "Length" property and cached
' until changed or reset. When the "Length" value changes, the new length is pushed to the first
' child layout if it is stretchable, unless a point of such a layout is being moved.
' EnsureSufficientQuantity raises any quantity under 1000 to 1000 and updates that layout. Locate
' moves the duct by cutting it and pasting it into the target location. A paste onto a layout
' block uses the block's work object as the secondary parent.
Imports System.Drawing.Drawing2D
Imports System.Math
Public Class VeltaNoWireDuct
    Inherits VeltaNoWorkObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub


    ' ************************************************************************************************
    ' Description:
    '   - Create a new wire duct.
    ' ==> PARAMETERS:
    '   - Parent: the parent object (usually the Location).
    '   - ReferenceWorkBlock: The workblock this work object belongs to. 
    ' ************************************************************************************************
    Public Sub New(ByVal Parent As VeltaNoObject, _
                   Optional ByVal ClassName As String = "Wire duct", _
                   Optional ByVal ReferenceWorkBlock As VeltaNoWorkBlock = Nothing, _
                   Optional ByVal IsSystem As Boolean = False, _
                   Optional ByVal [ReadOnly] As Boolean = False, _
                   Optional ByVal FromDerivedClass As Boolean = False)

        MyBase.New(Parent, ClassName, ReferenceWorkBlock, IsSystem, [ReadOnly], True, Nothing, False, Nothing)

        If Me.CreationError Then Exit Sub
        If Not FromDerivedClass Then
            Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub


    Public ReadOnly Property ParentLocation() As VeltaNoLocation
        Get
            ParentLocation = TryCast(Me.Parent(False), VeltaNoLocation)
        End Get
    End Property


    Private _CashedLengthPropertyDefinition As VeltaNoPropertyDefinition = Nothing
    Private _CashedLength As Integer

    Public Property Length() As Integer
        Get
            ' The cache counts as valid while the definition field is set. The setter and
            ' ResetCashedValues clear it so the next read parses the stored value again.
            If _CashedLengthPropertyDefinition Is Nothing Then
                _CashedLengthPropertyDefinition = Me.Class("Length", True)
                Dim LengthDisplayedString As String = _CashedLengthPropertyDefinition.GetValue(Me, True)
                Try
                    ' For example, "1200" gives 1200, while an empty or non-numeric value makes
                    ' CInt fail and the length becomes 0.
                    _CashedLength = CInt(LengthDisplayedString)
                Catch ex As Exception
                    _CashedLength = 0
                End Try
            End If

            Return _CashedLength
        End Get

        Set(ByVal value As Integer)
            ' An unchanged value is not written. The comparison reads the getter, which may reload
            ' the cache first.
            If value = Me.Length Then Exit Property

            Me.Class("Length", True).SetValue(Me, value.ToString, True, False)
            ' Clearing the cache makes the next read take the value from the property itself
            ' rather than from the integer just passed in.
            _CashedLengthPropertyDefinition = Nothing

        End Set
    End Property


    Public Overrides Function GetSecondaryPasteParent(ByVal PrimaryPasteParent As VeltaNoObject) As VeltaNoObject
        Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(PrimaryPasteParent, VeltaNoLayoutBlock)

        ' When the paste target is a layout block with a work object, the block's work object
        ' becomes the secondary paste parent.
        If LayoutBlock IsNot Nothing AndAlso LayoutBlock.ParentWorkObject IsNot Nothing Then
            Return LayoutBlock.ParentWorkObject
        Else
            Return MyBase.GetSecondaryPasteParent(PrimaryPasteParent)
        End If

    End Function


    Public Overrides Sub Locate(ByVal SourceLocation As VeltaNoLocation)
        ' A duct already in the location is left alone. Otherwise the clipboard is cleared first
        ' so the paste into the location holds only this duct.
        If Me.LocatedIn(False) Is SourceLocation Then Exit Sub

        Me.Session.ClipBoard.Clear()
        Me.Cut(False, False, True)

        SourceLocation.Paste(False, False, True, Nothing)
    End Sub


    Private Sub SetLengthForFirstLayoutInstance()
        ' Only the first child layout is used, and nothing happens if its instance is not
        ' stretchable.
        If Me.ChildrenLayouts.Count = 0 Then Exit Sub

        Dim LayoutBlock As VeltaNoLayoutBlock = TryCast(Me.ChildrenLayouts.List(0), VeltaNoLayoutBlock)
        Dim StretchableLayoutInstance As VeltaNoStretchableLayoutInstance = TryCast(LayoutBlock.LayoutInstance, VeltaNoStretchableLayoutInstance)

        If StretchableLayoutInstance Is Nothing Then Exit Sub

        StretchableLayoutInstance.SetLength(Me.Length)

    End Sub

    Public Overrides Function ResetCashedValues(ByVal ResetChildrenCash As Boolean, _
                                                 Optional ByRef AlreadyResetObjects As HashSet(Of String) = Nothing) As Boolean
        ' If the base reset declines, False is returned and the length cache is kept.
        If Not MyBase.ResetCashedValues(ResetChildrenCash, AlreadyResetObjects) Then Return False
        _CashedLengthPropertyDefinition = Nothing
        Return True
    End Function

    Protected Overrides Function EnsureSufficientQuantity(Optional ByVal DisplayMessage As Boolean = True) As Boolean
        EnsureSufficientQuantity = True
        ' Any exception is swallowed, and the function returns True unless the quantity was
        ' already reset to 1000.
        Try
            If Me.QuantityPropertyDefinition Is Nothing Then Exit Function
            ' For example, a quantity of 800 shows the message, is set to "1000", updates the
            ' layout and returns False, while 1000 or more returns True.
            If CType(Me.QuantityPropertyDefinition.GetValue(Me, True), Integer) >= 1000 Then Exit Function

            'Too short
            If DisplayMessage Then
                Dim Length1000MM As String = VeltaNoSetting.GetDisplayedValue("1000", VeltaNoSetting.Types.Measurement, Nothing, True)
                Me.Session.ShowMessage("Wire duct length can not be shorter than " + Length1000MM + "!", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Me.QuantityPropertyDefinition.SetValue(Me, "1000", True, False)
            Me.SetLengthForFirstLayoutInstance()
            EnsureSufficientQuantity = False

        Catch ex As Exception

        End Try
    End Function

    Public Overrides Sub RaiseEvent_ObjectValueChanged(Optional ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder = Nothing)
        MyBase.RaiseEvent_ObjectValueChanged(ValueHolder)

        If ValueHolder Is Nothing Then Exit Sub

        Select Case ValueHolder.Name
            Case "Length"
                ' While a stretchable instance's first point is being moved, Length changes are
                ' not pushed back into the layout.
                If VeltaNoStretchableLayoutInstance.Point1BeingMoved = False Then
                    Me.SetLengthForFirstLayoutInstance()
                End If
        End Select
    End Sub

End Class
