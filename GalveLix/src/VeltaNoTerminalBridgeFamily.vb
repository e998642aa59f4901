' Represents one group of bridged terminal junctions being drawn in a lane and tracks which
' members have appeared so far. The constructor takes the junction's bridge family, drops
' junctions with no parent terminal, counts the starting junction as shown, and adds itself to the
' lane. Add then records further members until IsFilled reports that every filtered member has
' been shown.
Option Strict On
Option Explicit On
Option Infer Off

Imports ElviNo

Public Class VeltaNoTerminalBridgeFamily

#Region "Constructor"
  Public Sub New(ByVal TerminalLevel As VeltaNoTerminalJunction, ByVal BridgeLineIndex As VeltaNoBridgeLineIndex)
    ' Passing a typed Nothing selects the GetBridgeFamily overload that takes a
    ' VeltaNoBridgeFamily.
    _SourceBridgeFamily = Me.FilterOutHiddenJunctions(TerminalLevel.GetBridgeFamily(CType(Nothing, VeltaNoBridgeFamily)))
    Me.RepresentedTerminalLevels.Add(TerminalLevel, "")
    BridgeLineIndex.BridgeFamilies.Add(Me)
  End Sub
#End Region

#Region "Variables"
  Private _SourceBridgeFamily As VeltaNoDictionary
  Private _RepresentedTerminalLevels As New VeltaNoDictionary
#End Region

#Region "Properties"
  Private ReadOnly Property SourceBridgeFamily() As VeltaNoDictionary
    Get
      Return _SourceBridgeFamily
    End Get
  End Property
  Private ReadOnly Property RepresentedTerminalLevels() As VeltaNoDictionary
    Get
      Return _RepresentedTerminalLevels
    End Get
  End Property
  Public ReadOnly Property IsFilled() As Boolean
    Get
      ' Filled when the shown count reaches the size of the filtered family, e.g. a three-member
      ' family after its third distinct junction.
      If Me.SourceBridgeFamily.Count = Me.RepresentedTerminalLevels.Count Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
  Public ReadOnly Property RepresentedLevelsCount() As Integer
    Get
      Return Me.RepresentedTerminalLevels.Count
    End Get
  End Property
#End Region

#Region "Methods"
  Public Function IsInSourceFamily(ByVal TerminalLevel As VeltaNoTerminalJunction) As Boolean
    If Me.SourceBridgeFamily.ContainsKey(TerminalLevel.ID) Then Return True
    Return False
  End Function
  Public Sub Add(ByVal TerminalLevel As VeltaNoTerminalJunction)
    ' Junctions outside the family and ones already shown are ignored, so repeated rows do not
    ' fill the family early.
    If Not Me.SourceBridgeFamily.ContainsKey(TerminalLevel.ID) Then Exit Sub
    If Me.RepresentedTerminalLevels.ContainsKey(TerminalLevel.ID) Then Exit Sub
    Me.RepresentedTerminalLevels.Add(TerminalLevel, "")
  End Sub
  Private Function FilterOutHiddenJunctions(ByVal CurrentBridgedFamily As VeltaNoDictionary) As VeltaNoDictionary
    ' Nothing or empty input is returned as is. If an entry is not a junction, the cast fails, the
    ' loop stops, and only the entries kept so far are returned.
    If CurrentBridgedFamily Is Nothing OrElse CurrentBridgedFamily.Count = 0 Then Return CurrentBridgedFamily
    Dim FilteredBridgedFamily As New VeltaNoDictionary
    Try
      For Each sco As VeltaNoBaseObject In CurrentBridgedFamily.List
        Dim tj As VeltaNoTerminalJunction = DirectCast(sco, VeltaNoTerminalJunction)
        If tj.ParentTerminal IsNot Nothing Then
          FilteredBridgedFamily.Add(sco, "")
        End If
      Next
    Catch ex As Exception
    End Try
    Return FilteredBridgedFamily
  End Function
#End Region

End Class
