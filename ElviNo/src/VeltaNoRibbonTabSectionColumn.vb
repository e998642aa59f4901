' Groups ribbon items of one size into a column within a ribbon tab section and lays the columns
' out from left to right. The constructor takes the size and section from a first item and inserts
' the new column into the section's Columns, keeping large-item columns ahead of the rest. That
' first item is not put in the column here; that takes AddToColumn. Left is derived from the
' previous column's Left plus Width, so positions follow list order and shift whenever a column's
' widest item changes.
Imports ElviNo.VeltaNoInterfaces
Imports WW.Math
Imports WW.Cad.Geometry2D
Imports WW.Cad.IO

Public Class VeltaNoRibbonTabSectionColumn

#Region "Contained types"
#End Region

#Region "Contained objects"
    Private _ReferenceSize As VeltaNoRibbonItem.Sizes
#End Region

#Region "Contained properties"
    Private _RibbonItems As New List(Of VeltaNoRibbonItem)
    Private _ParentSection As VeltaNoRibbonTabSection = Nothing
#End Region

#Region "Exposed properties"
    ''' <summary>
    ''' With item texts shown, every size returns the section's large-item limit. Without texts,
    ''' large items get one per column and other sizes get two.
    ''' </summary>
    Public ReadOnly Property MaxItemsPerColumn() As Integer
        Get
            Select Case Me.ReferenceSize
                Case VeltaNoRibbonItem.Sizes.Large
                    If VeltaNoGlobalStuff.Session.ShowRibbonItemTexts Then
                        Return Me.ParentSection.MaxLargeItemsPerColumn
                    Else
                        Return 1
                    End If
                Case Else
                    If VeltaNoGlobalStuff.Session.ShowRibbonItemTexts Then
                        Return Me.ParentSection.MaxLargeItemsPerColumn
                    Else
                        Return 2
                    End If
            End Select
        End Get
    End Property

    Public ReadOnly Property ReferenceSize() As VeltaNoRibbonItem.Sizes
        Get
            Return _ReferenceSize
        End Get
    End Property

    Public ReadOnly Property RibbonItems() As List(Of VeltaNoRibbonItem)
        Get
            Return _RibbonItems
        End Get
    End Property

    Public ReadOnly Property Left() As Integer
        Get
            ' Example: a section Left of 100 and earlier columns 40 and 30 wide give the third
            ' column a Left of 170. A column not in the list starts at the section's Left.
            Dim TempLeft As Integer = Me.ParentSection.Left
            Dim TempIndex As Integer = Me.ParentSection.Columns.IndexOf(Me)
            Select Case True
                Case TempIndex = -1, TempIndex = 0
                Case Else
                    Dim PreviousColumn = Me.ParentSection.Columns(TempIndex - 1)
                    TempLeft = PreviousColumn.Left + PreviousColumn.Width
            End Select
            Return TempLeft
        End Get
    End Property

    Public ReadOnly Property Width() As Integer
        Get
            ' An empty column is 0 wide.
            Dim TempMaxWidth As Integer = 0
            For Each CurrentItem In Me.RibbonItems
                If CurrentItem.Width > TempMaxWidth Then TempMaxWidth = CurrentItem.Width
            Next
            Return TempMaxWidth
        End Get
    End Property

    Public ReadOnly Property Right() As Integer
        Get
            Return Me.Left + Me.Width
        End Get
    End Property

    Private ReadOnly Property ParentSection() As VeltaNoRibbonTabSection
        Get
            Return _ParentSection
        End Get
    End Property

#End Region

#Region "Exposed methods"
    Public Sub AddToColumn(ByVal CurrentItem As VeltaNoRibbonItem)
        If CurrentItem Is Nothing Then Return
        Me.RibbonItems.Add(CurrentItem)
        CurrentItem.ReferenceColumn = Me
    End Sub
#End Region

#Region "Private methods"
    Private Sub AddColumnToParentSection()
        ' Inserting just before the first non-large column keeps large columns together at the
        ' front, e.g. [L, S] plus a new L gives [L, L, S]. The loop exits at once because the list
        ' has just changed under For Each.
        If ReferenceSize = VeltaNoRibbonItem.Sizes.Large Then
            For Each CurrentColumnn In Me.ParentSection.Columns
                If CurrentColumnn.ReferenceSize <> VeltaNoRibbonItem.Sizes.Large Then
                    Me.ParentSection.Columns.Insert(Me.ParentSection.Columns.IndexOf(CurrentColumnn), Me)
                    Exit Sub
                End If
            Next
        End If
        Me.ParentSection.Columns.Add(Me)

    End Sub

#End Region

    Public Sub New(ByVal InitiatorItem As VeltaNoRibbonItem)
        If InitiatorItem Is Nothing Then Exit Sub
        _ReferenceSize = InitiatorItem.ItemSize
        _ParentSection = InitiatorItem.ParentRibbonTabSection
        Me.AddColumnToParentSection()
    End Sub

End Class
