' Grid cell for a library object column; it copies a chosen item's hierarchical path into the
' cell's value holder for the row's object.
Option Strict On
Option Explicit On
Option Infer Off

Imports ElviNo

Public Class VeltaNoLibraryObjectGridCell
  Inherits VeltaNoGridCell

  Public Sub New(ByVal Row As VeltaNoGridRow, ByVal ValueHolder As VeltaNoInterfaces.IVeltaNoValueHolder, _
                 Optional ByVal ColumnName As String = "", Optional ByVal RawValue As Boolean = False)
    MyBase.New(Row, ValueHolder, ColumnName, RawValue)
  End Sub

  ''' <summary>
  ''' A thumbnail viewer selection is always written. Otherwise only a graphical grouping that
  ''' shares a parent with the row's object and has a parent system is written; any other selection
  ''' leaves the value unchanged.
  ''' </summary>
  Public Sub FillValueHolderValueIfRequired(ByVal SelectedUIItem As VeltaNoInterfaces.IVeltaNoUIItem)
    Dim ThumbNailFamiliarViewerItem As VeltaNoThumbnailViewerItem = TryCast(SelectedUIItem, VeltaNoThumbnailViewerItem)
    Select Case ThumbNailFamiliarViewerItem IsNot Nothing
      Case True
        Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, ThumbNailFamiliarViewerItem.SourceVeltaNoObject.HierarchicalPathByString, True, False)
      Case Else
        Dim Graphical As VeltaNoGraphicalGrouping = TryCast(SelectedUIItem.SourceVeltaNoObject, VeltaNoGraphicalGrouping)
        If Graphical IsNot Nothing AndAlso Graphical.ShareParentWith(Me.ParentRow.SourceVeltaNoObject) AndAlso Graphical.ParentSystem IsNot Nothing Then _
         Me.SourceVeltaNoValueHolder.SetValue(Me.ParentRow.SourceVeltaNoObject, Graphical.HierarchicalPathByString, True, False)
    End Select

  End Sub
End Class
