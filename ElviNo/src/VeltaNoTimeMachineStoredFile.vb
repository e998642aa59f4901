Imports System.Xml
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Represents a stored file. Stored files are auto backup made by the software exit, or manually created by the user using the Save as function or the backup function.
''' </summary>
Public Class VeltaNoTimeMachineStoredFile
    Inherits VeltaNoObject

    Private _IconName As String

#Region "Initialisation and system methods"

    Public Sub New(ByVal ParentTimeMachine As VeltaNoTimeMachine, ByVal StoredFileInfo As XmlElement)
        MyBase.New(ParentTimeMachine, True, True, True, Nothing, False, "")
        InitialiseObject(StoredFileInfo)
    End Sub
    ''' <summary>
    ''' intiialise the object with all info required
    ''' </summary>
    ''' <param name="StoredFileInfo">Xml element describing the stored file.</param>
    Private Sub InitialiseObject(ByVal StoredFileInfo As XmlElement)

        ' The stored file name is the XML element's tag name, not its content.
        AddSetting("Stored file name", VeltaNoSetting.Types.Text, StoredFileInfo.Name, True, False, False, False)
        ' Every child node must be an element. A text or comment node fails the XmlElement cast
        ' and the constructor throws.
        For Each child As XmlElement In StoredFileInfo.ChildNodes
            ' Tags match case-insensitively after trimming, and unknown tags are ignored. A
            ' missing tag leaves its setting undefined, and the matching getter then returns "".
            Select Case child.Name.ToUpper.Trim
                Case "Class_name".ToUpper.Trim
                    AddSetting("Class name", VeltaNoSetting.Types.Text, child.InnerText, True, False, True, False)
                Case "Icon_name".ToUpper.Trim
                    _IconName = child.InnerText
                Case "File_path".ToUpper.Trim
                    ' Only the bare name is shown. For example, "D:\Work\Roof.xml" gives "Roof",
                    ' while the full path is kept separately.
                    AddSetting("File name", VeltaNoSetting.Types.Text, System.IO.Path.GetFileNameWithoutExtension(child.InnerText), True, False, True, False)
                    AddSetting("File Path", VeltaNoSetting.Types.Text, child.InnerText, True, False, True, False)
                Case "Last_update".ToUpper.Trim
                    ' LastUpdate reads this text as a tick count. For example, 864000000000 ticks
                    ' is 2 January 0001, one day after tick 0.
                    AddSetting("Last update", VeltaNoSetting.Types.DateTime, child.InnerText, True, False, True, False)
            End Select

        Next


    End Sub

    ''' <summary>
    ''' Test whether the object should be saved or not.
    ''' </summary>
    Public Overrides Function ShouldBeSaved() As Boolean
        ' Never saved; this object's data comes only from the XML passed to the constructor.
        Return False
    End Function


#End Region

#Region "Properties and methods used everywhere"
    ''' <summary>
    ''' Get the Icon's name
    ''' </summary>
    Public Overrides ReadOnly Property IconName() As String
        Get
            ' Nothing when the XML had no Icon_name element.
            Return _IconName
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the stored file to be displayed in the console.
    ''' </summary>
    Public Overrides ReadOnly Property DisplayedLabel(Optional ByVal UseExtendedLabel As Boolean = False) As String
        Get
            Return FileName
        End Get
    End Property

    ''' <summary>
    ''' Gets the name of the original file.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Try
                Return Me.GetSettingByName("File name").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Get the path where the stored file is located
    ''' </summary>
    Public ReadOnly Property StoredFilePath() As String
        Get
            Try
                Return Me.GetSettingByName("File Path").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the stored file
    ''' </summary>
    Public ReadOnly Property StoredFileName() As String
        Get
            Try
                Return Me.GetSettingByName("Stored file name").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the class associated to the stored file.
    ''' </summary>
    Public ReadOnly Property StoredFileClassName() As String
        Get
            Try
                Return Me.GetSettingByName("Class name").Value
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Test whether the object can be deleted or not
    ''' </summary>
    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Test whether the object can be copied then pasted or not
    ''' </summary>
    Public Overrides ReadOnly Property AllowCutCopyPaste() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Gets the parent timeMachine.
    ''' </summary>
    Public ReadOnly Property ParentTimeMachine() As VeltaNoTimeMachine
        Get
            ' Nothing when the parent is not a time machine; Remove checks for this.
            Return TryCast(Me.Parent, VeltaNoTimeMachine)
        End Get
    End Property
    ''' <summary>
    ''' Gets the date at which the last backup has been made.
    ''' </summary>
    Public ReadOnly Property LastUpdate() As Date
        Get
            Try
                Return New Date(CLng(Me.GetSettingByName("Last update").Value))
            Catch ex As Exception
                ' A missing or non-numeric value reports the current time, so such an entry looks
                ' like the newest backup.
                Return Now()
            End Try
        End Get
    End Property
#End Region


#Region "Specific methods"
    ''' <summary>
    ''' Restores the stored file at the original location.
    ''' </summary>
    Public Sub Restore(Optional ByVal ConfirmationMessage As Boolean = True)
        ' Any answer other than Yes cancels without touching files.
        If ConfirmationMessage Then
            If Session.ShowMessage("Are you sure you wish to restore this file?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.Yes Then
                Exit Sub
            End If
        End If
        Dim DestinationFilePath As String
        Dim LoadedObject As VeltaNoObject
        DestinationFilePath = GetFullFilePath(StoredFilePath)
        ' If the destination is open, it is saved before the copy. The restored file then
        ' overwrites that save, not the reverse. The save also happens when the copy later fails.
        LoadedObject = Session.GetLoadedObject(DestinationFilePath)
        If LoadedObject IsNot Nothing Then
            LoadedObject.Save(LoadedObject.GetFullFilePath(Nothing), True, False, False, False, False)
        End If
        Try
            ' Overwrites an existing destination. A missing stored file throws and is reported by
            ' the handler below.
            File.Copy(ParentTimeMachine(True).TimeMachinesPath & Path.DirectorySeparatorChar & StoredFileName, DestinationFilePath, True)
            ' The key is trimmed and upper-cased, so lookups in FilesRestored must normalise the
            ' same way.
            VeltaNoTimeMachine.FilesRestored.Add(DestinationFilePath.Trim.ToUpper)
            Session.ShowMessage("The file is restored." & _
                                         "<br><br>VeltaNo will now need to restart to finalise the restoring process.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            ' The restarter is launched before the session quits. A failure from here on reaches
            ' the handler with the file already replaced and recorded.
            Process.Start(My.Application.Info.DirectoryPath & Path.DirectorySeparatorChar & "VeltaNoRestarter.exe")
            ' The class name is compared case-insensitively. Only a project passes its path to
            ' Quit; every other class passes "".
            If StoredFileClassName.Trim.ToUpper = "Project".ToUpper Then
                Session.Quit(False, Me(True).GetRelativePath(DestinationFilePath.Trim))
            Else
                Session.Quit(False, "")
            End If

        Catch ex As Exception
            Session.ShowMessage("An error occured while attempting to restore the file." & _
                                  "<br><br>Error details:" & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Exit Sub
        End Try


    End Sub
    ''' <summary>
    ''' Does nothing when the parent is not a time machine.
    ''' </summary>
    Public Sub Remove()
        If ParentTimeMachine IsNot Nothing Then
            ParentTimeMachine.RemoveStoredFile(Me)
        End If
    End Sub

#End Region

End Class
