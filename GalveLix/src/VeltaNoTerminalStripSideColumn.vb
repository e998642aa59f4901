' Grid column bound to one side of a terminal strip, with a fixed header.
Option Strict On
Option Explicit On
Option Infer Off

Imports ElviNo

Public Class VeltaNoTerminalStripSideColumn
  Inherits VeltaNoGridColumn

#Region "Constructor"
  Public Sub New(ByVal ParentQuery As VeltaNoGridRowExecutedQuery, ByVal Name As String, _
                 ByVal ColumnIndex As Integer, ByVal Side As VeltaNoTerminalStrip.Sides)
    MyBase.New(ParentQuery, Name, ColumnIndex, "")
    _Side = Side
  End Sub
#End Region

#Region "Variables"
  Private _Side As VeltaNoTerminalStrip.Sides
#End Region

#Region "Properties"
  Public Property Side() As VeltaNoTerminalStrip.Sides
    Get
      Return _Side
    End Get
    Set(ByVal value As VeltaNoTerminalStrip.Sides)
      _Side = value
    End Set
  End Property
  ''' <summary>
  ''' The setter discards its value, so the header stays as the base column holds it, which is empty
  ''' as passed from the constructor.
  ''' </summary>
  Public Overrides Property HeaderText() As String
    Get
      Return MyBase.HeaderText
    End Get
    Set(ByVal value As String)
    End Set
  End Property
#End Region

End Class
