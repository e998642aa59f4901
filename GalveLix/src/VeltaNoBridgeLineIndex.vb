' Lays out one vertical lane of terminal bridge lines in a bridge column and groups bridged
' terminal junctions into families drawn in that lane. The indexer creates each lane, and the lane
' adds itself to the indexer's list. The indexer then passes each grid cell through every lane's
' SetLineForCell, in the order the column supplies. A lane keeps extending its most recent family
' until that family holds every member, and it starts a new family only when no lane yet claims
' the junction. Each lane's place in the list, turned into a 1-based number by the indexer, sets
' how far right its lines are drawn.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D
Imports ElviNo

Public Class VeltaNoBridgeLineIndex

#Region "Constructor"
  Public Sub New(ByVal ParentIndexer As VeltaNoBridgeLineIndexer)
    MyBase.New()
    _ParentIndexer = ParentIndexer
    ' Registering here, before any SetLineForCell call, gives the indexer at least one lane. That
    ' lets BridgeFamilyStatus answer Undefined instead of Unrequired for a bridged junction that
    ' has no family yet.
    ParentIndexer.BridgeLineIndexes.Add(Me)
  End Sub
#End Region

#Region "Variables"
  Private _ParentIndexer As VeltaNoBridgeLineIndexer
  Private _BridgeFamilies As New List(Of VeltaNoTerminalBridgeFamily)
#End Region

#Region "Enumerations"
  Public Enum BridgeFamilyStatus
    Open
    Closed
    Undefined
    Unrequired
  End Enum
#End Region

#Region "Properties"
  Private ReadOnly Property ParentIndexer() As VeltaNoBridgeLineIndexer
    Get
      Return _ParentIndexer
    End Get
  End Property
  Public ReadOnly Property BridgeFamilies() As List(Of VeltaNoTerminalBridgeFamily)
    Get
      Return _BridgeFamilies
    End Get
  End Property
  ''' <summary>
  ''' A family is started only when this returns Nothing, so every earlier family was already filled
  ''' when its successor began; only the last one can still be open.
  ''' </summary>
  Public ReadOnly Property LastOpenBridgeFamily() As VeltaNoTerminalBridgeFamily
    Get
      If Me.BridgeFamilies.Count = 0 Then Return Nothing
      Dim BridgeFamily As VeltaNoTerminalBridgeFamily = BridgeFamilies(Me.BridgeFamilies.Count - 1)
      If BridgeFamily.IsFilled Then Return Nothing
      Return BridgeFamily
    End Get
  End Property
  Private ReadOnly Property Index() As Integer
    Get
      Return Me.ParentIndexer.GetIndex(Me)
    End Get
  End Property
#End Region

#Region "Methods"
  ''' <summary>
  ''' While the last family is open, the cell gets a line in this lane even if its junction is not
  ''' in that family, so the line runs on through unrelated rows. Such a line keeps the default Full
  ''' style. Exceptions are caught and discarded, so the call ends quietly.
  ''' </summary>
  Public Sub SetLineForCell(ByVal TerminalJunctionCell As VeltaNoGridCell, ByVal ThroughRefresh As Boolean)
    Try
      Dim NewBridgeLine As VeltaNoTerminalBridgeLine = Nothing
      Dim CurrentBridgeFamily As VeltaNoTerminalBridgeFamily = Me.LastOpenBridgeFamily
      If CurrentBridgeFamily IsNot Nothing AndAlso Not CurrentBridgeFamily.IsFilled Then
        NewBridgeLine = New VeltaNoTerminalBridgeLine(TerminalJunctionCell, Me.Index)
      End If
      ' A terminal row stands for its first junction; any other row must hold a junction itself,
      ' or the cell gets no family handling.
      Dim SadEarDiode As VeltaNoTerminal = TryCast(TerminalJunctionCell.ParentRow.SourceVeltaNoObject, VeltaNoTerminal)
      Dim SourceTerminalJunction As VeltaNoTerminalJunction = Nothing
      If SadEarDiode IsNot Nothing Then
        SourceTerminalJunction = TryCast(SadEarDiode.Junctions.List(0), VeltaNoTerminalJunction)
      Else
        SourceTerminalJunction = TryCast(TerminalJunctionCell.ParentRow.SourceVeltaNoObject, VeltaNoTerminalJunction)
      End If
      If SourceTerminalJunction Is Nothing Then Exit Sub

      ' A family is started here only if this lane had no open family and no lane holds a family
      ' containing the junction.
      If NewBridgeLine Is Nothing And SourceTerminalJunction.IsBridged And Me.ParentIndexer.BridgeFamilyStatus(SourceTerminalJunction) = VeltaNoBridgeLineIndex.BridgeFamilyStatus.Undefined Then
        NewBridgeLine = New VeltaNoTerminalBridgeLine(TerminalJunctionCell, Me.Index)
        CurrentBridgeFamily = New VeltaNoTerminalBridgeFamily(SourceTerminalJunction, Me)
      End If

      If SourceTerminalJunction.IsBridged And CurrentBridgeFamily IsNot Nothing Then
        If CurrentBridgeFamily.IsInSourceFamily(SourceTerminalJunction) Then
          NewBridgeLine.ShowDot = True
          CurrentBridgeFamily.Add(SourceTerminalJunction)
          ' Example with ThroughRefresh False and a three-member family: the first row gets MidLow
          ' (line from the row middle downward), the middle row keeps Full with a dot, and the
          ' third row fills the family and gets MidHigh (line from above down to the middle).
          ' ThroughRefresh swaps the two half styles. A one-member family is filled as soon as it
          ' is created and takes the end style.
          Select Case True
            Case CurrentBridgeFamily.IsFilled
              If ThroughRefresh Then
                NewBridgeLine.Style = VeltaNoTerminalBridgeLine.Styles.MidLow
              Else
                NewBridgeLine.Style = VeltaNoTerminalBridgeLine.Styles.MidHigh
              End If
            Case CurrentBridgeFamily.RepresentedLevelsCount = 1
              If ThroughRefresh Then
                NewBridgeLine.Style = VeltaNoTerminalBridgeLine.Styles.MidHigh
              Else
                NewBridgeLine.Style = VeltaNoTerminalBridgeLine.Styles.MidLow
              End If
          End Select

        End If
      End If
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Returns the first family in this lane whose filtered source family includes the junction, or
  ''' Nothing.
  ''' </summary>
  Public Function GetBridgeFamily(ByVal TerminalJunction As VeltaNoTerminalJunction) As VeltaNoTerminalBridgeFamily
    For Each _BridgeFamily As VeltaNoTerminalBridgeFamily In Me.BridgeFamilies
      If _BridgeFamily.IsInSourceFamily(TerminalJunction) Then Return _BridgeFamily
    Next
    Return Nothing
  End Function
#End Region

End Class
