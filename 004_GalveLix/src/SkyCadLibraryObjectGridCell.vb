Option Strict On
Option Explicit On
Option Infer Off

Imports ElviNo

Public Class SkyCadLibraryObjectGridCell
  Inherits SkyCadGridCell

  Public Sub New(ByVal Row As SkyCadGridRow, ByVal ValueHolder As SkyCadInterfaces.ISkyCadValueHolder, _
                 Optional ByVal ColumnName As String = "", Optional ByVal RawValue As Boolean = False)
    MyBase.New(Row, ValueHolder, ColumnName, RawValue)
  End Sub

  ''' <summary>
  ''' A thumbnail selection always writes its object's path. Any other selection writes only if its
  ''' object is a graphical grouping that shares the row object's parent and has a parent system.
  ''' Otherwise the value holder is left unchanged.
  ''' </summary>
  Public Sub FillValueHolderValueIfRequired(ByVal SelectedUIItem As SkyCadInterfaces.ISkyCadUIItem)
    Dim ThumbNailFamiliarViewerItem As SkyCadThumbnailViewerItem = TryCast(SelectedUIItem, SkyCadThumbnailViewerItem)
    Select Case ThumbNailFamiliarViewerItem IsNot Nothing
      Case True
        Me.SourceSkyCadValueHolder.SetValue(Me.ParentRow.SourceSkyCadObject, ThumbNailFamiliarViewerItem.SourceSkyCadObject.HierarchicalPathByString, True, False)
      Case Else
        Dim Graphical As SkyCadGraphicalGrouping = TryCast(SelectedUIItem.SourceSkyCadObject, SkyCadGraphicalGrouping)
        If Graphical IsNot Nothing AndAlso Graphical.ShareParentWith(Me.ParentRow.SourceSkyCadObject) AndAlso Graphical.ParentSystem IsNot Nothing Then _
         Me.SourceSkyCadValueHolder.SetValue(Me.ParentRow.SourceSkyCadObject, Graphical.HierarchicalPathByString, True, False)
    End Select

  End Sub
End Class
