Option Strict On
Option Explicit On
Option Infer Off

Imports ElviNo.EnumHelper
Imports ElviNo

''' <summary>
''' Column tied to one side of a terminal strip.
''' </summary>
Public Class SkyCadTerminalStripSideColumn
  Inherits SkyCadGridColumn

#Region "Constructor"
  Public Sub New(ByVal ParentQuery As SkyCadGridRowExecutedQuery, ByVal Name As String, _
                 ByVal ColumnIndex As Integer, ByVal Side As SkyCadTerminalStrip.Sides)
    MyBase.New(ParentQuery, Name, ColumnIndex, "")
    _Side = Side
  End Sub
#End Region

#Region "Variables"
  Private _Side As SkyCadTerminalStrip.Sides
#End Region

#Region "Properties"
  Public Property Side() As SkyCadTerminalStrip.Sides
    Get
      Return _Side
    End Get
    Set(ByVal value As SkyCadTerminalStrip.Sides)
      _Side = value
    End Set
  End Property
  ''' <summary>
  ''' The setter ignores every value, so the header text cannot be changed through this property.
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
