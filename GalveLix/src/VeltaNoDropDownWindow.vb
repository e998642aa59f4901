' A drop-down list placed under a VeltaNoTextValueEditor, built from the ListOfValues of that
' editor's source grid cell. InitialiseDropDownWindow clears it and rebuilds it on each call, so
' it must run every time the list opens. Items are stacked vertically and the window height is
' capped at MaxHeight. A click writes the chosen value back and hides both the window and the
' editor.
Option Strict On
Imports ElviNo

Public Class VeltaNoDropDownWindow : Inherits VeltaNoContainer
    Sub New(SourceTextValueEditor As VeltaNoTextValueEditor)
        MyBase.New()
        _ParentTextValueEditor = SourceTextValueEditor
        RoundedCorners = False
        BorderStyle = Windows.Forms.BorderStyle.FixedSingle
        MaxHeight = 300
    End Sub

    Private _ItemList As New List(Of VeltaNoDropDownItem)
    Public ReadOnly Property ItemList As List(Of VeltaNoDropDownItem)
        Get
            Return _ItemList
        End Get
    End Property

    Private _MaxHeight As Integer
    Public Property MaxHeight As Integer
        Get
            Return _MaxHeight
        End Get
        Set(value As Integer)
            _MaxHeight = value
        End Set
    End Property

    Private _ParentTextValueEditor As VeltaNoTextValueEditor
    Public ReadOnly Property ParentTextValueEditor As VeltaNoTextValueEditor
        Get
            Return _ParentTextValueEditor
        End Get
    End Property

    Public Sub InitialiseDropDownWindow()
        Width = ParentTextValueEditor.Width
        Location = New Point(ParentTextValueEditor.Left, ParentTextValueEditor.Bottom)
        For Each Item In ItemList
            RealArea.Controls.Remove(Item)
        Next
        ' Clearing here means each rebuild starts from no items, so items from the last opening do
        ' not pile up.
        ItemList.Clear()

        For Each SettingKey In ParentTextValueEditor.SourceGridCell.ListOfValues
            Dim NewItem As VeltaNoDropDownItem
            Select Case ParentTextValueEditor.SourceGridCell.SourceVeltaNoValueHolder.ValueType
                Case ElviNo.VeltaNoSetting.Types.RgbColor
                    ' For RgbColor settings each key must be an ARGB integer string, the same form
                    ' BaseStringValue produces.
                    NewItem = New VeltaNoDropDownItem(Color.FromArgb(CInt(SettingKey)))
                Case Else
                    NewItem = New VeltaNoDropDownItem(SettingKey)
            End Select

            NewItem.Width = Width - ParentTextValueEditor.ParentTreeView.DropDownIconWidth

            ' Each item starts at the previous item's Bottom, so 20-high items land at y = 0, 20,
            ' 40.
            If ItemList.Count = 0 Then
                NewItem.Location = New Point(0, 0)
            Else
                NewItem.Location = New Point(0, ItemList.Item(ItemList.Count - 1).Bottom)
            End If
            ItemList.Add(NewItem)
            Controls.Add(NewItem)

            ' Every rebuilt item gets its own handler, which routes its click to this window.
            AddHandler NewItem.ItemClicked, AddressOf ItemClicked
        Next

        ' Only whole items are counted, stopping at the first that would overflow. With MaxHeight
        ' 300, 23-high items give 13 items and a height of 299. An empty list leaves the height at
        ' 0.
        Height = 0
        For Each Item In ItemList
            If Height + Item.Height <= MaxHeight Then
                Height += Item.Height
            Else
                Exit For
            End If
        Next

        ' The tree view is widened so the window's right edge stays inside it.
        If Right > ParentTextValueEditor.ParentTreeView.Width Then ParentTextValueEditor.ParentTreeView.Width = Right

        Show()
    End Sub

    Private Sub ItemClicked(Item As VeltaNoDropDownItem)
        ' Plain values only fill the editor's TextBox. A color is written straight to the setting
        ' as its ARGB string.
        If ParentTextValueEditor.SourceGridCell.SourceVeltaNoValueHolder.ValueType <> VeltaNoSetting.Types.RgbColor Then
            ParentTextValueEditor.TextBox.Text = Item.BaseStringValue
        Else
            ParentTextValueEditor.SourceGridCell.SourceVeltaNoValueHolder.SetValue(ParentTextValueEditor.SourceGridCell.ParentRow.SourceVeltaNoObject, Item.BaseStringValue, True, False)
        End If

        Visible = False
        ParentTextValueEditor.Visible = False
    End Sub
End Class
