' Hands out successive anchor points for channel blocks created automatically around a header
' block, with a separate cursor for each of the two channel sides. The constructor fixes the
' spacing, the two corners of the header's displayed area and the starting cursors. Each
' GetNextPositionForChannel call returns the current cursor for the requested side and then moves
' it past the channel just placed, so positions depend on call order.
Imports ElviNo.VeltaNoGraphicalIO.ChannelSides

Public Class VeltaNoBlockgeneratorSpacingCalculator

    Sub New(HeaderBlock As VeltaNoWorkBlock, SymbolStandard As VeltaNoLibrary.SymbolStandards)
        _Spacing = HeaderBlock.ChannelAutoCreationSpacing * HeaderBlock.Environment(True).GridStep
        _SymbolStandard = SymbolStandard
        ' Half the spacing, rounded down in grid units, offsets the first channel:
        ' ChannelAutoCreationSpacing 5 and GridStep 10 give Spacing 50 and SpacingAddin Floor(2.5)
        ' * 10 = 20.
        Dim SpacingAddin As Integer = CInt(Math.Floor(HeaderBlock.ChannelAutoCreationSpacing / 2) *
                                      HeaderBlock.Environment(True).GridStep)
        ' MostTopLeft takes the area's Left and Bottom, and MostBottomRight its Right and Top; the
        ' rest of the class reads them in that form.
        _MostTopLeft = New Point(HeaderBlock.DisplayedArea.Left, HeaderBlock.DisplayedArea.Bottom)
        _MostBottomRight = New Point(HeaderBlock.DisplayedArea.Right, HeaderBlock.DisplayedArea.Top)
        Select Case SymbolStandard
            Case VeltaNoLibrary.SymbolStandards.Legacy, VeltaNoLibrary.SymbolStandards.ANSI16_5_0
                _CurrentSideAPosition = MostBottomRight.Y - SpacingAddin
                _CurrentSideBPosition = _CurrentSideAPosition
            Case Else
                _CurrentSideAPosition = MostBottomRight.X + SpacingAddin
                _CurrentSideBPosition = _CurrentSideAPosition
        End Select
    End Sub

    Private ReadOnly Property Spacing As Integer

    Private ReadOnly Property SymbolStandard As VeltaNoLibrary.SymbolStandards

    Private Property CurrentSideAPosition As Integer

    Private Property CurrentSideBPosition As Integer

    Private ReadOnly Property MostTopLeft As Point

    Private ReadOnly Property MostBottomRight As Point

    Public Function GetNextPositionForChannel(SourceChannelBlock As VeltaNoGraphicalIO,
                                              ConnectionPortGroupTypeClass As VeltaNoClass) As Point
        Dim returnValue As Point
        Select Case SymbolStandard
            Case VeltaNoLibrary.SymbolStandards.Legacy, VeltaNoLibrary.SymbolStandards.ANSI16_5_0
                Select Case ConnectionPortGroupTypeClass.ChannelSide
                    Case VeltaNoGraphicalIO.ChannelSides.Side_A
                        returnValue.X = MostTopLeft.X
                        returnValue.Y = CurrentSideAPosition
                        ' The cursor moves by the block's lowest connection point minus Spacing.
                        ' Side B below follows the same rule with its own cursor.
                        CurrentSideAPosition += SourceChannelBlock.GetMostBottomConnectionPointPosition - Spacing
                    Case Else
                        returnValue.X = MostBottomRight.X
                        returnValue.Y = CurrentSideBPosition
                        CurrentSideBPosition += SourceChannelBlock.GetMostBottomConnectionPointPosition - Spacing
                End Select
            Case Else
                Select Case ConnectionPortGroupTypeClass.ChannelSide
                    Case VeltaNoGraphicalIO.ChannelSides.Side_A
                        returnValue.X = CurrentSideAPosition
                        returnValue.Y = MostTopLeft.Y
                        ' Along X the cursor advances by the block's farthest right connection
                        ' point plus Spacing, which leaves a Spacing gap after each channel.
                        CurrentSideAPosition += SourceChannelBlock.GetFarthestRightConnectionPointPosition + Spacing
                    Case Else
                        returnValue.X = CurrentSideBPosition
                        returnValue.Y = MostBottomRight.Y
                        CurrentSideBPosition += SourceChannelBlock.GetFarthestRightConnectionPointPosition + Spacing
                End Select
        End Select

        Return returnValue
    End Function
End Class
