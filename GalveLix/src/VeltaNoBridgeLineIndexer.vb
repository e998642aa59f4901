' Owns the bridge lanes of one terminal bridge column. It runs each grid cell through every
' existing lane, opens a new lane when a bridged junction still has no line drawn, and reports
' whether a lane already holds a junction's family. The column clears it before rebuilding all
' cells and reads RequiredCellWidth to widen itself to fit the lanes.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports ElviNo

Public Class VeltaNoBridgeLineIndexer

#Region "Constructor"
  Public Sub New(ByVal ParentColumn As VeltaNoTerminalBridgeColumn)
    MyBase.New()
    _ParentColumn = ParentColumn
  End Sub
#End Region

#Region "Variables"
  Private _ParentColumn As VeltaNoTerminalBridgeColumn
  Private _BridgeLineIndexes As New List(Of VeltaNoBridgeLineIndex)
#End Region

#Region "Properties"
  Private ReadOnly Property ParentColumn() As VeltaNoTerminalBridgeColumn
    Get
      Return _ParentColumn
    End Get
  End Property
  Public ReadOnly Property BridgeLineIndexes() As List(Of VeltaNoBridgeLineIndex)
    Get
      Return _BridgeLineIndexes
    End Get
  End Property
  Public ReadOnly Property RequiredCellWidth() As Integer
    Get
      ' Each lane takes BridgeLineOffSet pixels, plus 20 spare; for example, three lanes at 15 px
      ' give 3*15+20 = 65.
      Return Me.BridgeLineIndexes.Count * Me.ParentColumn.BridgeLineOffSet + 20
    End Get
  End Property
#End Region


#Region "Methods"
  Public Sub Clear()
    Me.BridgeLineIndexes.Clear()
  End Sub
  ''' <summary>
  ''' Cells with no source object are skipped entirely. Existing lanes go first, so an open family
  ''' can claim the cell before a new lane is considered.
  ''' </summary>
  Public Sub SetBridgeLinesForCell(ByVal TerminalJunctionGridCell As VeltaNoGridCell, ByVal ThroughRefresh As Boolean)
    If TerminalJunctionGridCell.ParentRow.SourceVeltaNoObject Is Nothing Then Exit Sub

    For Each Index As VeltaNoBridgeLineIndex In Me.BridgeLineIndexes
      Index.SetLineForCell(TerminalJunctionGridCell, ThroughRefresh)
    Next
    ' Unlike the lane's own lookup, this reads the terminal from RefreshObject and requires at
    ' least one junction before taking the first.
    Dim SadEarDiode As VeltaNoTerminal = TryCast(TerminalJunctionGridCell.ParentRow.SourceVeltaNoObject.RefreshObject, VeltaNoTerminal)
    Dim SourceTerminalJunction As VeltaNoTerminalJunction = Nothing
    If SadEarDiode IsNot Nothing AndAlso SadEarDiode.Junctions.Count > 0 Then
      SourceTerminalJunction = TryCast(SadEarDiode.Junctions.List(0), VeltaNoTerminalJunction)
    Else
      SourceTerminalJunction = TryCast(TerminalJunctionGridCell.ParentRow.SourceVeltaNoObject,  _
                                       VeltaNoTerminalJunction)
    End If
    If SourceTerminalJunction IsNot Nothing Then
      If SourceTerminalJunction.IsBridged AndAlso Not TerminalJunctionGridCell.BridgeDrawn Then
        ' The new lane appends itself to BridgeLineIndexes in its constructor. It starts a family
        ' only if BridgeFamilyStatus then reports Undefined; otherwise it stays empty but still
        ' counts toward the column width.
        Dim BridgeLineIndex As New VeltaNoBridgeLineIndex(Me)
        BridgeLineIndex.SetLineForCell(TerminalJunctionGridCell, ThroughRefresh)
      End If
    End If
  End Sub
  ''' <summary>
  ''' Lane numbers start at 1, so the first lane is drawn one offset in from the cell's left edge; a
  ''' lane not in the list gives 0.
  ''' </summary>
  Public Function GetIndex(ByVal SourceIndex As VeltaNoBridgeLineIndex) As Integer
    Return Me.BridgeLineIndexes.IndexOf(SourceIndex) + 1
  End Function
  ''' <summary>
  ''' The result is Unrequired when the junction is not bridged or there are no lanes. Otherwise the
  ''' first lane holding its family decides Closed or Open. If lanes exist but none holds the
  ''' family, the result is Undefined, which allows a new family to be started.
  ''' </summary>
  Public Function BridgeFamilyStatus(ByVal TerminalJunction As VeltaNoTerminalJunction) As VeltaNoBridgeLineIndex.BridgeFamilyStatus
    If Not TerminalJunction.IsBridged(True) Then Return VeltaNoBridgeLineIndex.BridgeFamilyStatus.Unrequired
    Dim Response As VeltaNoBridgeLineIndex.BridgeFamilyStatus = VeltaNoBridgeLineIndex.BridgeFamilyStatus.Unrequired
    For Each Index As VeltaNoBridgeLineIndex In Me.BridgeLineIndexes
      Dim BridgeFamily As VeltaNoTerminalBridgeFamily = Index.GetBridgeFamily(TerminalJunction)
      Select Case BridgeFamily Is Nothing
        Case True
          Response = VeltaNoBridgeLineIndex.BridgeFamilyStatus.Undefined
        Case Else
          If BridgeFamily.IsFilled Then Return VeltaNoBridgeLineIndex.BridgeFamilyStatus.Closed
          Return VeltaNoBridgeLineIndex.BridgeFamilyStatus.Open
      End Select
    Next
    Return Response
  End Function
#End Region


End Class
