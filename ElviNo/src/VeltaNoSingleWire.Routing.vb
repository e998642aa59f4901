''' <summary>
''' The single-wire members that the routing and basic-wire interfaces name.
''' </summary>
Partial Public Class VeltaNoSingleWire

    ''' <summary>
    ''' One private property implements ID for all three interfaces. A caller holding the wire as
    ''' IVeltaNoRoutableElement, IVeltaNoSubRoutedElement or IVeltaNoBasicWire always gets the
    ''' wire's own ID.
    ''' </summary>
    Private ReadOnly Property IVeltaNoRouting_ID As String Implements IVeltaNoRoutableElement.ID, IVeltaNoSubRoutedElement.ID, IVeltaNoBasicWire.ID
        Get
            Return ID
        End Get
    End Property

    ''' <summary>
    ''' This property serves both the routable and the sub-routed interfaces. Exclusive is passed
    ''' through unchanged.
    ''' </summary>
    Private ReadOnly Property IVeltaNoRouting_RoutedThrough(ByVal Exclusive As Boolean) As VeltaNoDictionary Implements IVeltaNoRoutableElement.RoutedThrough, IVeltaNoSubRoutedElement.RoutedThrough
        Get
            Return RoutedThrough(Exclusive)
        End Get
    End Property

    Private ReadOnly Property IVeltaNoRouting_RoutedThroughConnections As VeltaNoDictionary Implements IVeltaNoRoutableElement.RoutedThroughConnections, IVeltaNoSubRoutedElement.RoutedThroughConnections
        Get
            Return RoutedThroughConnections
        End Get
    End Property

    ''' <summary>
    ''' Of the three interfaces, only IVeltaNoRoutableElement maps the routing and length-reset
    ''' actions. Both just call the wire's own methods.
    ''' </summary>
    Private Sub IVeltaNoRoutableElement_RouteThroughHarness() Implements IVeltaNoRoutableElement.RouteThroughHarness
        RouteThroughHarness()
    End Sub

    Private Sub IVeltaNoRoutableElement_ResetLength() Implements IVeltaNoRoutableElement.ResetLength
        ResetLength()
    End Sub

    Private ReadOnly Property IVeltaNoRoutableElement_HarnessExtremityConnectionPoints As VeltaNoDictionary Implements IVeltaNoRoutableElement.HarnessExtremityConnectionPoints
        Get
            Return HarnessExtremityConnectionPoints
        End Get
    End Property

    ''' <summary>
    ''' IsRouted and DerivedLength are mapped only for the sub-routed interface.
    ''' </summary>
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

    ''' <summary>
    ''' Of the three interfaces, only IVeltaNoBasicWire maps ConnectedPorts here.
    ''' </summary>
    Private ReadOnly Property IVeltaNoBasicWire_ConnectedPorts As VeltaNoDictionary Implements IVeltaNoBasicWire.ConnectedPorts
        Get
            Return ConnectedPorts
        End Get
    End Property

End Class
