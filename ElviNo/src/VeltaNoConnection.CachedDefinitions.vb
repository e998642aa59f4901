' Holds the cached property definitions, pens and cable-connection flag of a connection. The reset
' and update overrides of the class clear these fields, disposing the pens, so later reads start
' fresh.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class VeltaNoConnection



    'To replace Text.Position.X and Text.Position.Y properties
    Private _CashedHideCablingInfoPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedHideArrowPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedTextOffSetPropertyDefinition As VeltaNoPropertyDefinition

    ''' <summary>
    ''' False means the cable-connection answer is not cached; ResetCashedValues sets it back to
    ''' False.
    ''' </summary>
    Private _IsCableConnectionCashed As Boolean = False

    Private _CashedWidthPropertyDefinition As VeltaNoPropertyDefinition
    Private _CashedShowDottedWhenExternalPropertyDefinition As VeltaNoPropertyDefinition
    ''' <summary>
    ''' When UpdateCashedProperty receives this definition, it runs the whole ResetCashedValues
    ''' instead of clearing just this field.
    ''' </summary>
    Private _CashedLineStylePropertyDefinition As VeltaNoPropertyDefinition
    'To replace Text.Position.X and Text.Position.Y properties
    Private _AssociatedEquipotentialPropertyDefinition As VeltaNoPropertyDefinition

    Private _CashedMinimalLenghtToShowNumberPropertyDefinition As VeltaNoPropertyDefinition


    Private _CashedConnectionPen As Pen
    Private _CashedHighlightedPen As Pen


    Private _CashedDefaultPartNumberPropertyDefinition As VeltaNoPropertyDefinition


End Class
