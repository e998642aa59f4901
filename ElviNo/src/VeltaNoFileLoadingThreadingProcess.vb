Imports System.Threading
''' <summary>
''' The VeltaNoFileLoadingThreadingProcess class is used to load a VeltaNoObject from file.
''' </summary>
Public Class VeltaNoFileLoadingThreadingProcess
    Inherits VeltaNoThreadingProcess

    ''' <summary>
    ''' Creates a new VeltaNoFileLoadingThreadingProcess instance.
    ''' </summary>
    ''' <param name="ParentObject">The parent of the VeltaNoOBject to be loaded.</param>
    ''' <param name="FilePath">the path of the file to be loaded.</param>
    ''' <param name="ShowDialog">True to show the selection dialog prior to the loading.  False otherwise.</param>
	''' <param name="ForInstanceLoad">True if the loading is for VeltaNoLogicInstance. Will not rebuild class list.  False otherwise.</param>
	Public Sub New(ByVal ParentObject As VeltaNoObject, ByVal FilePath As String, ByVal ShowDialog As Boolean, ByVal DefaultFolder As String, ByVal NewInstanceID As String, _
	  ByVal ForInstanceLoad As Boolean)
		MyBase.New("Loading...")
		' A missing parent returns before any field or thread is set. LoadedObject stays Nothing
		' and no message is shown.
		If ParentObject Is Nothing Then Return
		Me._ParentObject = ParentObject
		Me._FilePath = FilePath
		Me._ShowDialog = ShowDialog
		Me._DefaultFolder = DefaultFolder
		Me._NewInstanceID = NewInstanceID
		Me._ForInstanceLoad = ForInstanceLoad
		Me._LocalThread = New Thread(AddressOf Me.LoadFile)

        ' A nested load runs inline through LoadFile(True), which passes no progress reporter, and
        ' failures are only recorded.
        Select Case ThreadingInProcess
            Case False
                ThreadingInProcess = True
                LocalThread.Start()
                Try
                    Do
                        Application.DoEvents()
                        Thread.Sleep(10)
                        If Not LocalThread.IsAlive Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ThreadingInProcess = False
                    ProgressBar.Dispose()
                End Try
                ' The exception is rethrown before the archive check, so the restore offer appears
                ' only when loading returned Nothing without throwing.
                If OccuredException IsNot Nothing Then Throw Me.OccuredException
                If Me._LoadedObject Is Nothing Then
                    ' FilePath here is the constructor parameter, not the property. The archive
                    ' lookup and the messages use the path as passed, not the path extracted from
                    ' a package.
                    Dim latestBackup As VeltaNoTimeMachineStoredFile = Me.ParentObject(True).TimeMachine.GetLatestStoredFile(FilePath)
                    If Not latestBackup Is Nothing Then
                        Dim result As DialogResult = VeltaNoGlobalStuff.Session.ShowMessage("An error occured while attempting to open the file:<br><br>" & vbCrLf & vbCrLf & _
                         FilePath & "<br><br>" & vbCrLf & vbCrLf & "Do you wish to revert back to the latest archived version of the same file?<br>(Dated " & _
                         latestBackup.LastUpdate.ToString() & ")", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                        ' The archived copy is restored only on Yes. On No, nothing is loaded.
                        If result = Windows.Forms.DialogResult.Yes Then latestBackup.Restore(False)
                    Else
                        VeltaNoGlobalStuff.Session.ShowMessage( _
                            "An error occured while attempting to open the file:" & vbCrLf & vbCrLf & FilePath, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
				End If
            Case True
                Me.LoadFile(True)
        End Select
    End Sub

	''' <summary>
	''' Progress updates are dropped while library folder content is loading. Values at or above
	''' MaxProgressValue are ignored, so with a maximum of 100 a value of 99 is stored but 100 is
	''' not.
	''' </summary>
	Public Overrides Property CurrentProgressValue() As Integer
        Get
            Return MyBase.CurrentProgressValue
        End Get
        Set(ByVal value As Integer)
            If Me.LibraryFolderContentLoading Then Return
            SyncLock Me
                If value >= Me.MaxProgressValue Then Return
                ' Writes the shared progress value of VeltaNoProgressBar rather than a
                ' per-instance field.
                VeltaNoProgressBar._CurrentProgessValue = value
            End SyncLock
        End Set
    End Property

#Region "Properties"
    ''' <summary>
    ''' The path of the file to be loaded.
    ''' </summary>
    ''' <returns>the path of the file to be loaded.</returns>
    Private ReadOnly Property FilePath As String
        Get
            Return Me._FilePath
        End Get
    End Property
	Private _FilePath As String = ""
	''' <summary>
	''' The parent of the VeltaNoOBject to be loaded.
	''' </summary>
	''' <returns>the parent of the VeltaNoOBject to be loaded.</returns>
	Private ReadOnly Property ParentObject As VeltaNoObject
		Get
			Return Me._ParentObject
		End Get
	End Property
	Private _ParentObject As VeltaNoObject
    ''' <summary>
    ''' Returns True to show the selection dialog prior to the loading.  False otherwise.
    ''' </summary>
    ''' <returns>True to show the selection dialog prior to the loading.  False otherwise.</returns>
    Public ReadOnly Property ShowDialog As Boolean
        Get
            Return Me._ShowDialog
        End Get
    End Property
    Private _ShowDialog As Boolean
    ''' <summary>
    ''' The loaded object.
    ''' </summary>
    ''' <returns>the loaded object.</returns>
    Public ReadOnly Property LoadedObject As VeltaNoObject
        Get
            Return Me._LoadedObject
        End Get
    End Property
	Private _LoadedObject As VeltaNoObject = Nothing
	''' <summary>
	''' Gets the default folder.
	''' </summary>
	Public ReadOnly Property DefaultFolder As String
		Get
			Return Me._DefaultFolder
		End Get
	End Property
	Private _DefaultFolder As String = ""
	''' <summary>
	''' Gets the NewInstanceID of the LogicInstance to be loaded.
	''' </summary>
	''' <returns>the NewInstanceID of the LogicInstance to be loaded.</returns>
	Public ReadOnly Property NewInstanceID As String
		Get
			Return Me._NewInstanceID
		End Get
	End Property
	Private _NewInstanceID As String = ""
	''' <summary>
		''' True if the loading is for VeltaNoLogicInstance. Will not rebuild class list.  False otherwise.
	'''  </summary>
	''' <returns>True if the loading is for VeltaNoLogicInstance. Will not rebuild class list.  False otherwise.</returns>
	Public ReadOnly Property ForInstanceLoad As Boolean
		Get
			Return Me._ForInstanceLoad
		End Get
	End Property
	Private _ForInstanceLoad As Boolean
	Public ReadOnly Property LibraryFolderContentLoading As Boolean
		Get
			SyncLock Me
				' Reads the shared flag kept by VeltaNoLibraryFolderLoadingThreadingProcess.
				Return VeltaNoLibraryFolderLoadingThreadingProcess._LibraryFolderContentLoading
			End SyncLock
		End Get
	End Property
#End Region

#Region "Functions"
	''' <summary>
	''' Load a VeltaNoObject from file.
	''' </summary>
	Public Sub LoadFile(Optional ByVal NoProgressBarUpdate As Boolean = False)
		Try
			' Package files are extracted first and _FilePath is replaced, so the FilePath
			' property returns the extracted path from here on.
			If VeltaNoIO.IsPackageFile(Me._FilePath) Then Me._FilePath = VeltaNoIO.ExtractPackageFile(Me._FilePath)
			' When NoProgressBarUpdate is set, Nothing is passed instead of this process, so the
			' loader receives no progress reporter.
			Select Case NoProgressBarUpdate
				Case True
					Me._LoadedObject = VeltaNoFileSystem.Load(Me.ParentObject, Me.FilePath, Me.ShowDialog, Me.DefaultFolder, Me.NewInstanceID, Nothing, _
								Me.ForInstanceLoad)
				Case Else
					Me._LoadedObject = VeltaNoFileSystem.Load(Me.ParentObject, Me.FilePath, Me.ShowDialog, Me.DefaultFolder, Me.NewInstanceID, Me, _
								Me.ForInstanceLoad)
			End Select
		Catch ex As Exception
			Me.OccuredException = ex
			If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
		End Try
	End Sub
#End Region
End Class
