''' <summary>
''' Cached values of VeltaNoCable: class property values (valid while their property definition is
''' held) and collections computed from the drawing and the nets, cleared by ResetCashedValues.
''' </summary>
Partial Public Class VeltaNoCable

    Private _CashedFlip As Boolean
    Private _CashedFlipPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedLength As Integer
    Private _CashedLengthPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedTwistedGroup As Boolean
    Private _CashedTwistedGroupPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedWireNumberingType As WireNumberingTypes
    Private _CashedWireNumberingTypePropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedListOfValuesForWireNumbering As String
    Private _CashedListOfValuesForWireNumberingPropertyDefinition As VeltaNoPropertyDefinition

    ''' <summary>Longest derived length of the sub-wires; -1 until computed.</summary>
    Private _CashedDerivedLength As Integer = -1

    Private _CashedLinkedCableIndicators As VeltaNoDictionary
    Private _CashedRoutedThroughConnections As VeltaNoDictionary
    Private _CashedRoutedThroughExclusive As VeltaNoDictionary
    Private _CashedRoutedThroughInclusive As VeltaNoDictionary
    Private _CashedSubNets As VeltaNoDictionary
    Private _SourceComponents As VeltaNoDictionary
    Private _DestinationComponents As VeltaNoDictionary

End Class
