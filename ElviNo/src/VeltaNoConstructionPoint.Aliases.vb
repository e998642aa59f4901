''' <summary>
''' Names under which callers read the displayed position of a construction point; each returns
''' DisplayedPosition.
''' </summary>
Partial Public Class VeltaNoConstructionPoint

    ''' <summary>
    ''' Arguments pass through unchanged, and these defaults match every other alias, so a call that
    ''' omits them gives the same point under any name.
    ''' </summary>
    Public ReadOnly Property Position(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            ' Point is a structure, so the caller gets its own copy, and changing it does not move
            ' the construction point.
            Return DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
        End Get
    End Property

    ''' <summary>
    ''' Changing a default here alone would make this name return a different point from the others
    ''' for the same short call.
    ''' </summary>
    Public ReadOnly Property Location(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            Return DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
        End Get
    End Property

    ''' <summary>
    ''' This property is not marked Default, so callers must write Item(...) explicitly.
    ''' </summary>
    Public ReadOnly Property Item(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            Return DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
        End Get
    End Property

    ''' <summary>
    ''' ConsiderScale defaults to True here as well, so the result includes scaling unless the
    ''' caller passes False.
    ''' </summary>
    Public ReadOnly Property ConnectionPointPosition(ByVal RootGraphicalElement As VeltaNoGraphicalElement, Optional ByVal NoRotation As Boolean = False, Optional ByVal ConsiderScale As Boolean = True, Optional ByVal SourceAngle As Integer = 0) As Point
        Get
            Return DisplayedPosition(RootGraphicalElement, NoRotation, ConsiderScale, SourceAngle)
        End Get
    End Property

End Class

Partial Public Class VeltaNoConstructionPoint

    ''' <summary>Relative X and Y read from the class properties, valid while their definitions are held.</summary>
    Private _CashedFixedRelativeX As Integer
    Private _CashedFixedRelativeY As Integer

End Class
