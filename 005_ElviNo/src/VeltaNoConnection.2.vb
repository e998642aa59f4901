Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoConnection

    ''' <summary>
    ''' False marks the equipotential and net branch caches below as stale. AddToLinkCash and
    ''' RemoveFromLinkCash set it to False.
    ''' </summary>
    Private _AssociatedEquipotentialCashed As Boolean = False
    Private _CashedAssociatedNetBranches As HashSet(Of VeltaNoNetBranch)
    Private _CashedEquipotentialClass As VeltaNoEquipotentialClass
    Private _CashedEquipotentialClassPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedNetBranchClass As VeltaNoNetBranchClass
    Private _CashedNetBranchClassPropertyDefinition As VeltaNoPropertyDefinition

    Private _CashedConnectionDotSizePropertyDefinition As VeltaNoPropertyDefinition

    'To replace Text.Position.X and Text.Position.Y properties
    Private _CashedConnectionTextPositionPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedHideCablingInfoPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedHideConnectionNumberPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedHideArrowPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedTextOffSetPropertyDefinition As VeltaNoPropertyDefinition
    ''' <summary>
    ''' A cached value is valid only while its flag ending in Cashed is True. The reset methods set
    ''' these flags to False.
    ''' </summary>
    Private _ArrowPolylineCashed As Boolean = False

    Private _ExtrenalWireCashed As Boolean = False
    Private _IsCableConnectionCashed As Boolean = False

    Private _CashedWidthPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedShowDottedWhenExternalPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedLineStylePropertyDefinition As VeltaNoPropertyDefinition
    'To replace Text.Position.X and Text.Position.Y properties
    Private _CashedireTextPositionPropertyDefinition As VeltaNoPropertyDefinition
    Private _AssociatedEquipotentialPropertyDefinition As VeltaNoPropertyDefinition
    Private _WireTextCashed As Boolean = False

    Private _CashedMinimalLenghtToShowNumberPropertyDefinition As VeltaNoPropertyDefinition

    ''' <summary>
    ''' Set by AddObjectToChildrenCashes to the last line segment added.
    ''' </summary>
    Private _CashedPrimaryLineSegment As VeltaNoLineSegmentObject

    ''' <summary>
    ''' Cached pens and paths are disposed in ResetCashedValues and ResetGraphicalCashes before
    ''' being dropped.
    ''' </summary>
    Private _CashedConnectionPen As Pen
    Private _CashedHighlightedPen As Pen
    Private _CashedExternalWireLinePen As Pen
    Private _CashedConnectionPath As GraphicsPath
    Private _CashedSleevingPath As GraphicsPath

    Private _CashedOrthogonalPropertyDefinition As VeltaNoPropertyDefinition

    Private _CashedDefaultPartNumberPropertyDefinition As VeltaNoPropertyDefinition


End Class
