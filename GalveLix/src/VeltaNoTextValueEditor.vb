' Provides an in-place editor that sits over a tree-view grid cell, shows the cell's value in a
' text box and writes the edited text back to the cell's value holder when the editor becomes
' hidden. InitialiseValueEditor must run first. It records the cell and raises the Initialising
' flag so that the SelectedItem setter and the VisibleChanged handler skip write-back while setup
' calls Show. It then places the control over the cell and may open the drop-down window or a date
' calendar. The VisibleChanged handler commits the text, converting it by value type, and then
' updates work ID freezing. A nested message filter hides the editor when a mouse button is
' pressed outside its windows or when the owning form deactivates, so hiding is what triggers the
' commit.
Imports ElviNo.VeltaNoGlobalStuff
Imports ElviNo
Imports ElviNo.VeltaNoSetting
Imports System.Windows.Forms
Imports System.Globalization

Public Class VeltaNoTextValueEditor
    Inherits VeltaNoDropDown

    ''' <summary>
    ''' Registered with the application's message loop in the constructor and removed again in
    ''' Dispose; the two calls must stay paired.
    ''' </summary>
    Private Property myFilter As Filter

    ''' <summary>
    ''' The drop-down window and the calendar are added as children of the parent tree view, not of
    ''' this editor. This lets the calendar sit below the cell, outside the editor's cell-sized
    ''' bounds. Both start hidden.
    ''' </summary>
    Public Sub New(ByVal ParentTreeView As VeltaNoTreeView)

        MyBase.New(ParentTreeView)

        'Add item to treeview but don't show it.
        Me.ParentTreeView.Controls.Add(DropDownWindow)
        Me.ParentTreeView.Controls.Add(Calendar)
        Calendar.Hide()
        DropDownWindow.Hide()

        ' FindForm may still return Nothing here if the editor is not yet on a form; the filter's
        ' ParentChanged handler picks up the form later.
        myFilter = New Filter(Me)
        Application.AddMessageFilter(myFilter)

    End Sub

    ''' <summary>
    ''' The field initialiser passes Me before the constructor body runs, so the window exists when
    ''' the constructor adds it to the tree view.
    ''' </summary>
    Private WithEvents _DropDownWindow As New VeltaNoDropDownWindow(Me)
    Public ReadOnly Property DropDownWindow As VeltaNoDropDownWindow
        Get
            Return _DropDownWindow
        End Get
    End Property

    ''' <summary>
    ''' True only while InitialiseValueEditor runs. During that time, item assignments and Show
    ''' calls do not write to the source value holder.
    ''' </summary>
    Private Property Initialising As Boolean

    Private _SourceGridCell As VeltaNoGridCell
    Public ReadOnly Property SourceGridCell As VeltaNoGridCell
        Get
            Return _SourceGridCell
        End Get
    End Property

    Private ReadOnly Property ValueList As List(Of String)
    Private ReadOnly Property ValueType As VeltaNoSetting.Types
    Private ReadOnly Property ListType As VeltaNoSetting.ListTypes

    ''' <summary>
    ''' Outside initialisation, assigning an item writes its base string to the source through
    ''' SetSourceObjectValue and then hides the editor, which also runs the VisibleChanged handler.
    ''' </summary>
    Public Overrides Property SelectedItem As VeltaNoDropDownItem
        Get
            If _SelectedItem Is Nothing Then Return Nothing
            Return _SelectedItem
        End Get
        Set(value As VeltaNoDropDownItem)

            _SelectedItem = value

            If Initialising = False Then
                SetSourceObjectValue()
                Me.Visible = False 'This hides the list window if it was open
            End If

        End Set
    End Property

    Private WithEvents _Calendar As New MonthCalendar
    Public ReadOnly Property Calendar As MonthCalendar
        Get
            Return _Calendar
        End Get
    End Property

    ''' <summary>
    ''' Copied from the cell at initialisation. When True, the text box edits the value as stored,
    ''' and VisibleChanged writes the text back unconverted.
    ''' </summary>
    Private _RawValue As Boolean
    Public ReadOnly Property RawValue As Boolean
        Get
            Return _RawValue
        End Get
    End Property

    ''' <summary>
    ''' The filter is removed from the application and its references are cleared; otherwise the
    ''' application would keep routing mouse messages to a filter that still points at this disposed
    ''' control.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing AndAlso myFilter IsNot Nothing Then
            Application.RemoveMessageFilter(myFilter)
            myFilter.Detach()
            myFilter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Binds the editor to Cell, fills the text box, moves and sizes the editor over the cell, and
    ''' optionally toggles the drop-down or opens the calendar. DropDownClicked is True when the
    ''' call comes from the cell's drop-down icon.
    ''' </summary>
    Public Sub InitialiseValueEditor(ByVal Cell As VeltaNoGridCell, Optional ByVal DropDownClicked As Boolean = False)

        Try

            'Record this...
            Initialising = True
            _SourceGridCell = Cell 'Kept as detached reference

            'Record the current value
            _RawValue = Cell.RawValue

            'Set the font
            Me.TextBox.Font = Cell.CellFont

            'Set the edit text...
            Dim WorkObject As VeltaNoObject = SourceGridCell.ParentRow.SourceVeltaNoObject
            ' For a query cell that allows editing, the value is read from the last queried work
            ' object instead of the row's own object.
            If SourceGridCell.IsQueryCell _
            AndAlso SourceGridCell.QueryCell.AllowEdit Then _
                WorkObject = SourceGridCell.LastQueriedWorkObject

            ' The two branches pass different flags to GetValue, and only the non-raw text goes
            ' through GetDisplayedValue for the holder's value type.
            If Not Cell.RawValue Then
                TextBox.Text = GetDisplayedValue(
                    SourceGridCell.SourceVeltaNoValueHolder.GetValue(WorkObject, True),
                    SourceGridCell.SourceVeltaNoValueHolder.ValueType)
            Else
                TextBox.Text = Cell.SourceVeltaNoValueHolder.GetValue(WorkObject, False)
            End If

            'Resize / re-position to ontop of the cell.
            Me.Location = New Point(Cell.Left + 1, Cell.Top - Me.ParentTreeView.VerticalOffSet)
            Me.Width = Cell.Width
            Me.Height = Cell.Height

            If RawValue Then
                'if rawValue then show the textbox straight away and set the text box to edit the value.
                'This is particularly usefull for system level projects.
                '... also good for chooseing a drop down
                Me.ShowTextBox()
                Me.Show()
                Me.TextBox.SelectionStart = 0
                Me.TextBox.SelectionLength = Me.TextBox.TextLength
                Me.TextBox.Focus()
            Else
                ' Colour values in non-raw mode skip showing and focusing the text here.
                If Not SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Colour Then
                    Me.Show()
                    Me.TextBox.SelectionStart = 0
                    Me.TextBox.SelectionLength = Me.TextBox.TextLength
                    Me.TextBox.Focus()
                End If
            End If

            ' PrefabPopup lists use a different window, so the text box stays hidden. Every other
            ' list type goes through ShowTextBox, which sizes the box around the drop-down icon.
            If SourceGridCell.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.PrefabPopup Then
                'we show a different window for thsi kind of list.
                Me.TextBox.Visible = False
            Else
                ShowTextBox()
            End If

            'Now Initialise the dropdown
            If DropDownClicked Then
                ' Acts as a toggle: a hidden drop-down window is initialised and opened, a visible
                ' one is closed, and the tree view is then redrawn.
                If Not DropDownWindow.Visible Then
                    DropDownWindow.InitialiseDropDownWindow()
                Else
                    DropDownWindow.Hide()
                End If
                If ParentTreeView IsNot Nothing Then ParentTreeView.ResetDisplay(False)
            End If

            ' Date values also get the calendar, placed directly below the cell.
            If SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Date Then
                InitialiseCalendar(Cell)
            End If

            'all done
            Initialising = False

        Catch ex As Exception

            ' Initialising is cleared before Hide, so if the editor was already visible, hiding it
            ' runs the write-back path of VisibleChanged.
            Initialising = False
            Me.Hide()

        End Try

    End Sub

    ''' <summary>
    ''' Seeds the calendar from the cell's stored date, positions it under the cell and enlarges the
    ''' tree view so that the calendar fits inside it.
    ''' </summary>
    Private Sub InitialiseCalendar(ByVal Cell As VeltaNoGridCell)

        If Cell.SourceVeltaNoValueHolder.ValueType <> VeltaNoSetting.Types.Date Then Exit Sub

        'set initial date using current datevalue
        Dim CurrentValue As String = Cell.SourceVeltaNoValueHolder.GetValue(Cell.ParentRow.SourceVeltaNoObject, True)
        Dim CurrentDate As Date

        ' A value that fails the format check, or that fails CDate after formatting, leaves the
        ' calendar on today's date.
        If VerifyValueFormat(CurrentValue, Cell.SourceVeltaNoValueHolder.ValueType) Then
            Try
                CurrentDate = CDate(GetDisplayedValue(Cell.SourceVeltaNoValueHolder.GetValue(Cell.ParentRow.SourceVeltaNoObject, True), VeltaNoSetting.Types.Date))
            Catch ex As Exception
                CurrentDate = Today
            End Try
        Else
            CurrentDate = Today
        End If

        Calendar.SetDate(CurrentDate)
        Calendar.BackColor = Color.FromArgb(255, 230, 230, 230)
        Calendar.Location = New Point(Cell.Left, Cell.Bottom)
        Calendar.Show()
        ' The calendar is a child of the tree view, so the tree view is widened or heightened to
        ' contain it. For example, a calendar Right of 520 on a tree view 480 wide sets the width
        ' to 520.
        If Calendar.Right > ParentTreeView.Width Then ParentTreeView.Width = Calendar.Right
        If Calendar.Bottom > ParentTreeView.Height Then ParentTreeView.Height = Calendar.Bottom

    End Sub

    ''' <summary>
    ''' Wraps the current source value in a new item and assigns it to SelectedItem. Outside
    ''' initialisation, that assignment writes the value back and hides the editor.
    ''' </summary>
    Protected Overrides Sub ShowCurrentItemValue()

        'set item base on source object value
        Dim SetValue As Object = GetSourceObjectDropDownValue()
        Me.SelectedItem = New VeltaNoDropDownItem(SetValue)

    End Sub

    ''' <summary>
    ''' Writes the selected item's base string to the value holder. The type test compares exact
    ''' types, so a holder whose runtime type is neither of the two listed types is left unchanged.
    ''' </summary>
    Private Sub SetSourceObjectValue()

        'Verify this object is a setting (not a prim?)
        Dim HolderType As Type = SourceGridCell.SourceVeltaNoValueHolder.GetType
        Select Case True

            Case HolderType = GetType(VeltaNoSetting)
                Dim cValueHolder As VeltaNoSetting = SourceGridCell.SourceVeltaNoValueHolder
                cValueHolder.Value = SelectedItem.BaseStringValue

            Case HolderType = GetType(VeltaNoPropertyDefinition)
                Dim cValueHolder As VeltaNoPropertyDefinition = SourceGridCell.SourceVeltaNoValueHolder
                ' Captured before SetValue so that FreezeWorkIDIfNeeded can tell whether the write
                ' changed the value.
                Dim prevWorkID As String = cValueHolder.GetValue(SourceGridCell.ParentRow.SourceVeltaNoObject, False)
                cValueHolder.SetValue(SourceGridCell.ParentRow.SourceVeltaNoObject, SelectedItem.BaseStringValue)
                FreezeWorkIDIfNeeded(prevWorkID)

        End Select

    End Sub

    ''' <summary>
    ''' Returns an empty string when the cell has no value holder.
    ''' </summary>
    Private Function GetSourceObjectBaseValue() As String
        If SourceGridCell.SourceVeltaNoValueHolder IsNot Nothing Then
            Return SourceGridCell.SourceVeltaNoValueHolder.GetValue(SourceGridCell.ParentRow.SourceVeltaNoObject, True)
        Else
            Return ""
        End If
    End Function

    Private Function GetSourceObjectDropDownValue() As Object

        'get the Number 
        Dim baseValue As String = GetSourceObjectBaseValue()

        'do the switch to set the returned value type
        Select Case SourceGridCell.SourceVeltaNoValueHolder.ValueType
            Case VeltaNoSetting.Types.Colour
                ' A colour is stored as an integer ARGB string. CInt throws if the text is not
                ' numeric, and the caller does not catch that.
                Return Color.FromArgb(CInt(baseValue))
            Case Else
                Return baseValue
        End Select

    End Function

    ''' <summary>
    ''' Toggles the item list: an expanded list is collapsed. Otherwise the list is rebuilt from
    ''' ValueList and expanded. A conversion error shows a message and leaves the list collapsed.
    ''' </summary>
    Private Sub FillItemListAndShow()

        Try

            If Expanded Then
                CollapseList()
                Exit Sub
            End If

            ' Cleared first so that repeated openings do not add duplicate items.
            ItemList.Clear()

            ' When ValueList is Nothing, the list is expanded with no items.
            If ValueList IsNot Nothing Then

                For Each strItem As String In ValueList

                    'Get the displayed string value for this item
                    Dim DisplayValue As String = GetDisplayedValue(strItem, ValueType)

                    'If the object type is a Colour, Convert the string into a System Colour and create an item from it.
                    'AddItem will convert this on it's own into the intrinsic colour.
                    If ValueType = VeltaNoSetting.Types.Colour Then
                        'Convert it into a color type.
                        Me.AddItem(Color.FromArgb(CInt(DisplayValue)))
                    Else
                        ' Colour entries above become Color values; every other value type is
                        ' added as its display string.
                        Me.AddItem(DisplayValue)
                    End If

                Next

            End If

            ExpandList()

        Catch ex As Exception
            Session.ShowMessage("Incorrect value format.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Sizes and shows the text box, then lets the tooltip manager show a hint for the value holder
    ''' if one is required.
    ''' </summary>
    Protected Overrides Sub ShowTextBox()

        If SourceGridCell.SourceVeltaNoValueHolder.ListType = VeltaNoSetting.ListTypes.None Then
            ' With no list, the box takes the full width minus 1. Otherwise it leaves room for the
            ' drop-down icon: a width of 120 with a 20-wide icon gives 103.
            Me.TextBox.Width = Me.Width - 1
        Else
            Me.TextBox.Width = Me.Width - DropDownIconArea.Width + 3
        End If

        Me.TextBox.Show()

        'Give tooltip to the value if needed
        Session.ToolTipsManager.DisplayToolTipIfRequired _
            (VeltaNoTooTipsManager.ToolTipsIDs.CurrentlySelectedObjectHasName,
             SourceGridCell.SourceVeltaNoValueHolder)

    End Sub

    ''' <summary>
    ''' Acts only when the raw value differs from PreviousValue and the holder is the work ID
    ''' property of a VeltaNoWorkObject. A non-blank new value freezes the work ID and a blank one
    ''' unfreezes it. Any exception is swallowed.
    ''' </summary>
    Private Sub FreezeWorkIDIfNeeded(ByVal PreviousValue As String)

        Try

            If SourceGridCell IsNot Nothing _
            AndAlso SourceGridCell.SourceVeltaNoValueHolder IsNot Nothing _
            AndAlso SourceGridCell.ParentRow IsNot Nothing _
            AndAlso SourceGridCell.ParentRow.SourceVeltaNoObject IsNot Nothing Then
                Dim WorkObject As VeltaNoObject = Nothing

                ' Unlike InitialiseValueEditor, this uses the last queried work object for any
                ' query cell, whether or not it allows editing.
                If SourceGridCell.IsQueryCell Then
                    WorkObject = SourceGridCell.LastQueriedWorkObject
                Else
                    WorkObject = SourceGridCell.ParentRow.SourceVeltaNoObject
                End If

                If SourceGridCell.SourceVeltaNoValueHolder.GetValue(WorkObject, False) <> PreviousValue Then

                    Dim PropertyDef As VeltaNoPropertyDefinition = TryCast(SourceGridCell.SourceVeltaNoValueHolder, VeltaNoPropertyDefinition)

                    If PropertyDef IsNot Nothing Then

                        Dim WorkObj As VeltaNoWorkObject = TryCast(WorkObject, VeltaNoWorkObject)

                        If WorkObj IsNot Nothing Then
                            If PropertyDef.IsWorkIDProperty(WorkObj) Then
                                ' The value is trimmed first, so a value made only of spaces
                                ' unfreezes the work ID.
                                If Not PropertyDef.GetValue(WorkObj, True).Trim = "" Then
                                    WorkObj.WorkIDFrozen = True
                                Else
                                    WorkObj.WorkIDFrozen = False
                                End If
                            End If
                        End If

                    End If

                End If

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Shifts the editor and its drop-down window vertically together by Delta pixels; zero does
    ''' nothing.
    ''' </summary>
    Public Sub Move(ByVal Delta As Integer)

        If Delta = 0 Then Exit Sub
        Me.Top += Delta
        Me.DropDownWindow.Top += Delta

    End Sub

    ''' <summary>
    ''' Opens the filled list when the editor is hidden. When it is shown, hiding it goes through
    ''' the commit in VisibleChanged.
    ''' </summary>
    Private Sub VeltaNoTextValueEditor_DropDownIconClicked() Handles Me.DropDownIconClicked

        'Expand or contract the list
        If Not Me.Visible Then
            FillItemListAndShow()
        Else
            Me.Hide()
        End If

    End Sub

    ''' <summary>
    ''' Keeps the text box width in step with the editor's width.
    ''' </summary>
    Private Sub VeltaNoTextValueEditor_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged

        ShowTextBox()

    End Sub

    ''' <summary>
    ''' This handler is the commit point. Hiding the editor, whether by the message filter, a
    ''' selection, the calendar or the drop-down icon, writes the text to the source, restores focus
    ''' to the form and tidies up the popups.
    ''' </summary>
    Private Sub VeltaNoTextValueEditor_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        ' While the editor is visible, the container is told not to take focus back to the tree
        ' view.
        If ParentTreeView.ParentVeltaNoContainer IsNot Nothing Then
            If Me.Visible Then
                'Do not auto set focus to the tree view
                ParentTreeView.ParentVeltaNoContainer.CancelSetFocus = True
            Else
                'Allow container reset focus of tree view as usual.
                ParentTreeView.ParentVeltaNoContainer.CancelSetFocus = False
            End If
        End If

        ' During initialisation, only the focus flag above is updated.
        If Initialising Then Exit Sub

        'Initialisation is complete...
        'Get value
        Dim ObjectValue As String = SourceGridCell.SourceVeltaNoValueHolder.GetValue(SourceGridCell.ParentRow.SourceVeltaNoObject, False)

        'if escape or list down etc...
        If Not Cancel And Not Me.Visible Then '...prevents this code being called multiple times?
            ' The whole commit is bracketed by a matching pair of user function calls, and each
            ' SetValue inside it is bracketed by its own pair with the same label.
            Session.InitialiseUserFunctionCall("Value manually entered")

            ' The raw text is written exactly as typed, with no type-specific conversion.
            If RawValue Then
                Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                SourceGridCell.SourceVeltaNoValueHolder.SetValue(SourceGridCell.ParentRow.SourceVeltaNoObject, TextBox.Text)
                Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
            Else
                Dim sCell As VeltaNoSetting = TryCast(SourceGridCell.SourceVeltaNoValueHolder, VeltaNoSetting)
                Select Case True
                    ' A Name setting whose parent is a system object is never renamed; the user
                    ' gets a message and nothing is written.
                    Case sCell IsNot Nothing AndAlso sCell.Name = "Name" AndAlso sCell.Parent IsNot Nothing AndAlso CType(sCell.Parent, VeltaNoBaseObject).IsSystem
                        Session.ShowMessage("You can not rename a system object.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Case SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Measurement
                        'deduce whether value is valid yet.
                        'Has to extract to a double (ignting units).
                        Dim Value As String = VeltaNoGlobalStuff.Session.Units
                        Try
                            ' Text containing "<r:" is written unchanged. Otherwise the session's
                            ' units string is removed and the rest is parsed with the current
                            ' culture. For example, with units "mm", the text "12.5 mm" becomes
                            ' 12.5 before ConvertMeasurementValue.
                            If Not TextBox.Text.Contains("<r:") Then
                                Dim ValueString As String = Replace(TextBox.Text, Value, "").Trim
                                Dim ValueNumber As Single = Convert.ToSingle(ValueString, CultureInfo.CurrentCulture)
                                'Convert value and then push it to UserSetting class.
                                Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                                SourceGridCell.SourceVeltaNoValueHolder.SetValue(
                                    SourceGridCell.ParentRow.SourceVeltaNoObject,
                                    ConvertMeasurementValue(ValueNumber))
                                Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                            Else
                                Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                                SourceGridCell.SourceVeltaNoValueHolder.SetValue(
                                    SourceGridCell.ParentRow.SourceVeltaNoObject,
                                    TextBox.Text)
                                Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                            End If
                        Catch ex As Exception
                            Session.ShowMessage("Incorrect value format.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    Case SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Int
                        Try
                            ' Dots are first turned into commas, then every comma becomes the
                            ' current culture's decimal separator. Under a culture using ".", both
                            ' "3,5" and "3.5" become "3.5".
                            Dim ValueString As String = TextBox.Text.Replace("."c, ","c)
                            ValueString = ValueString.Replace(",", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                            Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                            SourceGridCell.SourceVeltaNoValueHolder.SetValue(
                                    SourceGridCell.ParentRow.SourceVeltaNoObject,
                                    ValueString)
                            Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                        Catch ex As Exception
                            Session.ShowMessage("Incorrect value format.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    ' The trimmed text is written only if it passes the web address format check;
                    ' otherwise a message is shown and the stored value is kept.
                    Case SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.WebAddress

                        Try

                            'Get and cleanse string
                            Dim ValueString As String = TextBox.Text.Trim

                            'Run it through the sub
                            If VerifyValueFormat(ValueString, VeltaNoSetting.Types.WebAddress) Then

                                'Set str - if apears ok then send to the object
                                Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                                SourceGridCell.SourceVeltaNoValueHolder.SetValue(
                                    SourceGridCell.ParentRow.SourceVeltaNoObject,
                                    ValueString)
                                Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")

                            Else

                                'If screwy, show an error and keep the previous stored value
                                Session.ShowMessage("Incorrect value format.", MessageBoxButtons.OK, MessageBoxIcon.Error)

                            End If

                        Catch ex As Exception
                            Session.ShowMessage("Incorrect value format.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    ' Handles every remaining type except Colour, which is not written here. For
                    ' an editable query cell, the write goes to the last queried work object.
                    Case SourceGridCell.SourceVeltaNoValueHolder.ValueType <> VeltaNoSetting.Types.Colour 'Colors are handled otherwise
                        Dim SObject As VeltaNoObject = SourceGridCell.ParentRow.SourceVeltaNoObject
                        If SourceGridCell.IsQueryCell _
                            AndAlso SourceGridCell.QueryCell.AllowEdit Then _
                            SObject = SourceGridCell.LastQueriedWorkObject
                        If Not SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.Date Then
                            Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                            SourceGridCell.SourceVeltaNoValueHolder.SetValue(SObject, TextBox.Text)
                            Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                        Else
                            'null texts
                            If TextBox.Text.Trim = "" Then
                                Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                                SourceGridCell.SourceVeltaNoValueHolder.SetValue(SObject, "")
                                Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                            Else
                                Try
                                    'Clean null entries...
                                    Session.InitialiseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                                    SourceGridCell.SourceVeltaNoValueHolder.SetValue(SObject, CDate(TextBox.Text).Ticks.ToString)
                                    Session.CloseUserFunctionCall("SourceVeltaNoValueHolder.SetValue")
                                Catch ex As Exception
                                    Session.ShowMessage("Incorrect value format.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End Try
                            End If
                        End If
                End Select
            End If

            'freeze workid if needed.
            FreezeWorkIDIfNeeded(ObjectValue)
            ' Closes the outer call after the work ID check, which runs for every branch,
            ' including those that wrote nothing.
            Session.CloseUserFunctionCall("Value manually entered")

        End If

        ' Once hidden, the popups are closed and focus returns to the form with KeyPreview on. If
        ' Enter ended the edit, the view reacts as if Down was pressed, moving to the next row.
        If Not Me.Visible Then
            Me.DropDownWindow.Hide()
            Me.Calendar.Hide()

            'Give focus to the treeveiw
            Me.ParentTreeView.ParentVeltaNoContainer.ParentVeltaNoForm.KeyPreview = True
            Me.ParentTreeView.ParentVeltaNoContainer.ParentForm.Focus()

            If EnterKeyedInInTextBox Then ParentTreeView.GetView.ReactToKeyPress(Keys.Down)

        End If

        'Force a refresh on web link settings when they become inactive
        If SourceGridCell.SourceVeltaNoValueHolder IsNot Nothing _
        AndAlso SourceGridCell.SourceVeltaNoValueHolder.ValueType = VeltaNoSetting.Types.WebLink Then
            ' The raw link text that was shown for editing is switched off when the editor hides,
            ' and the tree view is redrawn to show the link form again.
            If Not Me.Visible AndAlso SourceGridCell.ShowRawWebLink Then
                SourceGridCell.ShowRawWebLink = False
                SourceGridCell.ParentTreeView.ResetDisplay(False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The chosen date is formatted into the text box. Hiding then commits it through the date
    ''' branch of VisibleChanged, which parses the text back into ticks.
    ''' </summary>
    Private Sub _Calendar_DateSelected(ByVal sender As Object, ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles _Calendar.DateSelected
        Me.TextBox.Text = GetDisplayedValue(e.Start.Date.Ticks.ToString, VeltaNoSetting.Types.Date)
        Me.Hide()
    End Sub

    ''' <summary>
    ''' An application-wide message filter that closes the editor on outside mouse presses and when
    ''' the owning form loses activation.
    ''' </summary>
    Private Class Filter
        Implements IMessageFilter

        Sub New(ByVal OwnerControl As VeltaNoTextValueEditor)

            'set the local pointer to the control calling this.
            Me.cntrl = OwnerControl

            'Set the local pointer to the calling parent...
            cntrlsParentForm = OwnerControl.FindForm

        End Sub

        Private WithEvents cntrl As VeltaNoTextValueEditor
        Private WithEvents cntrlsParentForm As Form

        ''' <summary>
        ''' Windows message codes for left, right and extra mouse button down.
        ''' </summary>
        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_RBUTTONDOWN As Integer = &H204
        Const WM_XBUTTONDOWN As Integer = &H20B

        ''' <summary>
        ''' Always returns False, so no message is consumed and a click that closes the editor still
        ''' reaches its target.
        ''' </summary>
        Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage

            If (m.Msg = WM_LBUTTONDOWN _
                OrElse m.Msg = WM_XBUTTONDOWN _
                OrElse m.Msg = WM_RBUTTONDOWN) _
            AndAlso Me.cntrl.Visible Then
                ' Hides the editor only when the window receiving the press is outside the editor,
                ' its drop-down window and its calendar, including all their child controls.
                If Not SubControlClicked(m.HWnd) _
                    And m.HWnd <> Me.cntrl.Handle Then
                    Me.cntrl.Hide()
                End If
            End If

            Return False

        End Function

        Private Sub cntrlsParentForm_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles cntrlsParentForm.Deactivate
            Me.cntrl.Hide()
        End Sub

        ''' <summary>
        ''' Setting the WithEvents fields to Nothing unhooks their event handlers, so Deactivate and
        ''' ParentChanged no longer reach the editor.
        ''' </summary>
        Friend Sub Detach()
            cntrlsParentForm = Nothing
            cntrl = Nothing
        End Sub

        ''' <summary>
        ''' Keeps the watched form current when the editor is re-parented, since FindForm can return
        ''' Nothing at construction time.
        ''' </summary>
        Private Sub cntrl_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cntrl.ParentChanged
            cntrlsParentForm = Me.cntrl.FindForm
        End Sub

        Private Function SubControlClicked(ByVal HWnd As IntPtr) As Boolean

            'Check the controls
            If IsSubControlOf(HWnd, Me.cntrl.DropDownWindow) Then Return True
            If IsSubControlOf(HWnd, Me.cntrl.Calendar) Then Return True

            'Check the control's own handle for it's TextBox
            If IsSubControlOf(HWnd, Me.cntrl) Then Return True

            'Nope...
            Return False

        End Function

        ''' <summary>
        ''' Checks the given control and then walks its child controls recursively, comparing window
        ''' handles at each level.
        ''' </summary>
        Private Function IsSubControlOf(ByVal ControlHandle As IntPtr, ByVal ParentCntrl As Control) As Boolean

            'Check if this is parent
            If ControlHandle = ParentCntrl.Handle Then Return True

            For Each childControl As Control In ParentCntrl.Controls
                If ControlHandle = childControl.Handle Then Return True
                If IsSubControlOf(ControlHandle, childControl) Then Return True
            Next

            Return False

        End Function

    End Class

End Class
