' Collects a name, a width and a height through an explorer dialog and turns them into a new class
' under "Sheet" with hidden Width and Height property definitions. The three values live in system
' settings defined at construction, and properties read them back, falling back to "" or 0 on any
' error. CreateSheetSize reopens the dialog after each rejected entry until the input is valid or
' the dialog returns Nothing. The creator itself is excluded from saving.
Imports System.Windows.Forms
Imports RalraRia
Imports System.Drawing

Public Class VeltaNoSheetSizeCreator
    Inherits VeltaNoObject

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    Public Sub New(ByVal ParentEnvironment As VeltaNoEnvironment)
        MyBase.New(ParentEnvironment,
                   True,
                   False,
                   True)

        ' The settings are defined before the parent is notified of the new child.
        Me.DefineSystemSettings()

        Me.Parent.RaiseEvent_ObjectChildAdded(Me)
    End Sub

    Protected Overrides Sub DefineSystemSettings()
        MyBase.DefineSystemSettings()

        Me.AddSetting("Sheet size name", VeltaNoSetting.Types.Text, "")
        Me.AddSetting("Width", VeltaNoSetting.Types.Measurement, "")
        Me.AddSetting("Height", VeltaNoSetting.Types.Measurement, "")
    End Sub

    ''' <summary>
    ''' The environment the new sheet size class is created in: the creator's parent.
    ''' </summary>
    Public ReadOnly Property ParentEnvironment(Optional ByVal LoadIfEmpty As Boolean = True) As VeltaNoEnvironment
        Get
            Return Me.Environment(LoadIfEmpty)
        End Get
    End Property

    Public Overrides Function ShouldBeSaved() As Boolean
        Return False
    End Function

    Public ReadOnly Property SheetSizeName As String
        Get
            Try
                ' Any failure reading the setting yields "", which CreateSheetSize rejects as an
                ' empty name.
                Return Me.GetSettingByName("Sheet size name")(True)
            Catch ex As System.Exception
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Width As Integer
        Get
            Try
                ' A setting CInt cannot convert, such as blank text, yields 0, which
                ' CreateSheetSize then rejects as not greater than 0.
                Return CInt(Me.GetSettingByName("Width")(True))
            Catch ex As System.Exception
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Try
                Return CInt(Me.GetSettingByName("Height")(True))
            Catch ex As System.Exception
                Return 0
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayedLabel(Optional UseExtendedLabel As Boolean = False) As String
        Get
            Return "New sheet size creator"
        End Get
    End Property

    Public Function CreateSheetSize() As Boolean
        Try
' Target of GoTo TryAgain: after a rejected entry the same creator is shown again, so its settings
' still hold what was typed.
TryAgain:
            Dim SheetSizeList As List(Of VeltaNoObject) =
                Session.ActiveUI.ShowExplorer(Me,
                                              VeltaNoInterfaces.VeltaNoViewSetups.New_sheet_size_creator,
                                              VeltaNoInterfaces.TreeViewSetups.No_TreeView,
                                              "Sheet size name",
                                              Nothing,
                                              True,
                                              "")

            ' A Nothing result from the dialog ends creation with False, without further prompts.
            If SheetSizeList Is Nothing Then
                Return False
            End If

            ' Counter records how many checks have passed, in order: name (not blank, not already
            ' a class name), then width > 0, then height > 0. Each check runs only after the
            ' previous one passed, so an attempt shows at most one message. For example, a valid
            ' name with width 0 stops at 1 and reopens the dialog.
            Dim Counter As Integer = 0

            If Me.SheetSizeName.Trim = "" Then
                Session.ShowMessage("Sheet size name cannot be empty.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                If Me.ParentEnvironment(True).ClassList.ContainsKey(Me.SheetSizeName) Then
                    Session.ShowMessage("The name <strong>" & Me.SheetSizeName & "</strong> is already used by another class.",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation)
                Else
                    Counter += 1
                End If
            End If

            If Counter = 1 Then
                If Not Me.Width > 0 Then
                    Session.ShowMessage("Width must be greater than 0.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Counter += 1
                End If
            End If

            If Counter = 2 Then
                If Not Me.Height > 0 Then
                    Session.ShowMessage("Height must be greater than 0.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Else
                    Counter += 1
                End If
            End If

            If Counter = 3 Then
                ' With all input valid, a missing "Sheet" class or a Nothing from GetOrCreateClass
                ' ends with False and no retry.
                Dim BaseSheetClass As VeltaNoClass = Me.ParentEnvironment(True).GetClassByName("Sheet")

                If BaseSheetClass IsNot Nothing Then
                    Dim NewSheetClass As VeltaNoClass = BaseSheetClass.GetOrCreateClass(Me.SheetSizeName)

                    If NewSheetClass IsNot Nothing Then
                        ' Each entered number becomes the value passed to AddPropertyDefinition
                        ' and the initial value of a hidden measurement property; for example, a
                        ' width of 594 is stored as "594".
                        Dim WidthPD As VeltaNoPropertyDefinition = NewSheetClass.AddPropertyDefinition("Width", VeltaNoSetting.Types.Measurement, Me.Width.ToString)
                        WidthPD.IsVisibleProperty = False
                        WidthPD.InitialValue = Me.Width.ToString

                        Dim HeightPD As VeltaNoPropertyDefinition = NewSheetClass.AddPropertyDefinition("Height", VeltaNoSetting.Types.Measurement, Me.Height.ToString)
                        HeightPD.IsVisibleProperty = False
                        HeightPD.InitialValue = Me.Height.ToString

                        Return True
                    End If
                End If
            Else
                GoTo TryAgain
            End If
        Catch ex As System.Exception
            ' Any exception, including one from the dialog, shows a generic message and falls
            ' through to return False.
            Session.ShowMessage("An error occured trying to create a new sheet size.",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation)
        End Try

        Return False
    End Function
End Class
