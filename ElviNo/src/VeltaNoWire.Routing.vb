''' <summary>
''' The wire members that the routing and basic-wire interfaces name.
''' </summary>
Partial Public Class VeltaNoWire

    ''' <summary>
    ''' Each private member here forwards to the wire's own member of the same name, so interface
    ''' callers and direct callers get the same result.
    ''' </summary>
    Private ReadOnly Property IVeltaNoBasicWire_ConnectedPorts As VeltaNoDictionary Implements IVeltaNoBasicWire.ConnectedPorts
        Get
            Return ConnectedPorts
        End Get
    End Property

    ''' <summary>
    ''' This one method implements ResetLength for both IVeltaNoBasicWire and
    ''' IVeltaNoRoutableElement. A reset through either interface runs the same ResetLength.
    ''' </summary>
    Private Sub IVeltaNoRouting_ResetLength() Implements IVeltaNoBasicWire.ResetLength, IVeltaNoRoutableElement.ResetLength
        ResetLength()
    End Sub

    Private ReadOnly Property IVeltaNoRoutableElement_HarnessExtremityConnectionPoints As VeltaNoDictionary Implements IVeltaNoRoutableElement.HarnessExtremityConnectionPoints
        Get
            Return HarnessExtremityConnectionPoints
        End Get
    End Property

    Private ReadOnly Property IVeltaNoSubRoutedElement_IsRouted As Boolean Implements IVeltaNoSubRoutedElement.IsRouted
        Get
            Return IsRouted
        End Get
    End Property

    Private ReadOnly Property IVeltaNoSubRoutedElement_DerivedLength As Integer Implements IVeltaNoSubRoutedElement.DerivedLength
        Get
            Return DerivedLength
        End Get
    End Property

End Class
