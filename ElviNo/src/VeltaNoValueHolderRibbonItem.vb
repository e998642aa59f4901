''' <summary>
''' Represents a VeltaNoRibbonItem bound to a boolean value holder.
''' </summary>
Public Class VeltaNoValueHolderRibbonItem
    Inherits VeltaNoRibbonItem

    ''' <summary>
    ''' Creates a new VeltaNoValueHolderRibbonItem instance.
    ''' </summary>
    ''' <param name="ParentSection">Specifies the ribbon area when calling this VeltaNoRibbonCombo.</param>
    ''' <param name="MultipleCallerStatus">Specifies the number of callers by a VeltaNoRibbonCombo.</param>
    ''' <param name="ExecuteOnce">True if the linked object's method should be executed once regardless</param>
    ''' <param name="IconName">Name of the icon to be displayed.</param>
    ''' <param name="ItemSize">Size of the Ribbon icon.</param>
    ''' <param name="ItemText">The text to be associated with this built-in ribbon item.</param>
    ''' <param name="CallerObject">The caller object of the built-in ribbon item.</param>
    ''' <param name="FunctionCall">The function calling this built-in ribbon item.</param>
    ''' <param name="InContextualMenu">True if the built-in ribbon item should appear in the right-click context menu.</param>
    ''' <param name="ShortCutKeys">The keys to be pressed to raise the built-in ribbon item.</param>
    Public Sub New(ParentSection As VeltaNoRibbonTabSection, MultipleCallerStatus As MulipleCallersStatuses, ExecuteOnce As Boolean, IconName As String,
                   ItemSize As VeltaNoRibbonItem.Sizes, ItemText As String, CallerObject As VeltaNoInterfaces.IVeltaNoMenuCaller, FunctionCall As String,
                   InContextualMenu As Boolean, ShortCutKeys As HashSet(Of Keys), ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder, ValueHolderReferenceParent As VeltaNoObject, Optional CanToggle As Boolean = False)
        MyBase.New(ParentSection, MultipleCallerStatus, ExecuteOnce, IconName, ItemSize, ItemText, CallerObject, FunctionCall, InContextualMenu, ShortCutKeys, CanToggle, "")
        ' Only boolean value holders are accepted. Any other type throws at construction, naming
        ' the holder. A Nothing holder fails here on member access.
        If ValueHolder.ValueType <> VeltaNoSetting.Types.Boolean Then Throw New Exception("VeltaNoValueHolderRibbonItem error: ValueHolder must be of boolean type." & vbCrLf & "Current value holder: " & ValueHolder.Name)
        Me._AssociatedBooleanValueHolder = ValueHolder
        Me._AssociatedBooleanValueHolderReferenceParent = ValueHolderReferenceParent
    End Sub

    ''' <summary>
    ''' Status is not stored. It is read from and written to the value holder on each access, so it
    ''' always reflects the current setting.
    ''' </summary>
    Public Overrides Property Status As Statuses
        Get
            Dim valueHolderStatus As String
            ' The value is compared as a string with cstVeltaNoTRUE. Any other value, including an
            ' empty one, reads as Inactive.
            valueHolderStatus = Me.AssociatedBooleanValueHolder.GetValue(Me.AssociatedBooleanValueHolderReferenceParent, True)
            If valueHolderStatus = VeltaNoObject.cstVeltaNoTRUE Then Return Statuses.Active Else Return Statuses.Inactive
        End Get
        Set(value As Statuses)
            ' Every status other than Active writes the false constant, so setting the item to any
            ' non-active status turns the setting off.
            Select Case value
                Case Statuses.Active
                    Me.AssociatedBooleanValueHolder.SetValue(Me.AssociatedBooleanValueHolderReferenceParent, VeltaNoObject.cstVeltaNoTRUE, True, False)
                Case Else
                    Me.AssociatedBooleanValueHolder.SetValue(Me.AssociatedBooleanValueHolderReferenceParent, VeltaNoObject.cstVeltaNoFALSE, True, False)
            End Select
        End Set
    End Property


    Private ReadOnly Property AssociatedBooleanValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder
        Get
            Return Me._AssociatedBooleanValueHolder
        End Get
    End Property
    Private _AssociatedBooleanValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder


    Private ReadOnly Property AssociatedBooleanValueHolderReferenceParent As VeltaNoObject
        Get
            Return Me._AssociatedBooleanValueHolderReferenceParent
        End Get
    End Property
    Private _AssociatedBooleanValueHolderReferenceParent As VeltaNoObject

End Class
