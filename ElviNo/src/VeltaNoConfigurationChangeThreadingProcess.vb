Imports System.Threading

''' <summary>
''' The VeltaNoConfigurationChangeThreadingProcess class is used to activated or deactivate a VeltaNoOption with Multi-Plexing mode.
''' </summary>
Partial Public Class VeltaNoConfigurationChangeThreadingProcess
    Inherits VeltaNoThreadingProcess

''' <summary>
''' Creates a new VeltaNoConfigurationChangeThreadingProcess instance.
''' </summary>
''' <param name="SourceOption">An embedding (Enclosing) VeltaNoOption</param>
''' <param name="ActionType">The action type of the VeltaNoConfigurationChangeThreadingProcess.</param>
''' <param name="AllowMultiActivation">True allows activation of concurrent options.  False otherwise.</param>
Public Sub New(ByVal SourceOption As VeltaNoOption, ByVal ActionType As ConfigurationChangeTypes, ByVal AllowMultiActivation As Boolean)
	MyBase.New("Processing...")
	Me._SourceOption = SourceOption
	Me._ActionType = ActionType
	Me._AllowMultiActivation = AllowMultiActivation
	' With no source option the constructor returns before any thread is created, so nothing runs
	' and the progress display is not disposed here.
	If Me.SourceOption Is Nothing Then Return
	Me._LocalThread = New Thread(AddressOf Me.ProcessConfigurationChange)
	' Only the outermost process starts a worker thread. When ThreadingInProcess is already set,
	' the work runs inline on the calling thread, and a failure is only recorded in
	' OccuredException, not rethrown.
	Select Case ThreadingInProcess
		Case False
			ThreadingInProcess = True
			LocalThread.Start()
			Try
				' The calling thread keeps pumping window messages so the progress display stays
				' responsive, polling every 10 ms until the worker ends.
				Do
					Application.DoEvents()
					Thread.Sleep(10)
					If Not LocalThread.IsAlive Then Exit Do
				Loop
			Catch ex As Exception
				WaitForLocalThread()
				If Me.OccuredException Is Nothing Then Me.OccuredException = ex
			Finally
				' Cleared in Finally so that a later process can start its own thread even if the
				' pump loop threw.
				ThreadingInProcess = False
				ProgressBar.Dispose()
			End Try
			' Worker exceptions are caught there and rethrown here on the calling thread, after
			' the flag is reset and the progress display is disposed.
			If OccuredException IsNot Nothing Then Throw Me.OccuredException
		Case True
			Me.ProcessConfigurationChange()
	End Select
End Sub

#Region "Properties"
''' <summary>
''' Returns the source VeltaNoOption .
''' </summary>
''' <returns>the source VeltaNoOption.</returns>
Private ReadOnly Property SourceOption As VeltaNoOption
	Get
		Return Me._SourceOption
	End Get
End Property
Private _SourceOption As VeltaNoOption
''' <summary>
''' Returns the sensitivity action type of this VeltaNoConfigurationChangeThreadingProcess.
''' </summary>
''' <returns>the sensitivity action type of this VeltaNoConfigurationChangeThreadingProcess.</returns>
Private ReadOnly Property ActionType As ConfigurationChangeTypes
	Get
		Return Me._ActionType
	End Get
End Property
Private _ActionType As ConfigurationChangeTypes
''' <summary>
''' Returns true if this VeltaNoConfigurationChangeThreadingProcess allows concurrent activation.  False otherwise.
''' </summary>
''' <returns>true if this VeltaNoConfigurationChangeThreadingProcess allows concurrent activation.  False otherwise.</returns>
Private ReadOnly Property AllowMultiActivation As Boolean
	Get
		Return Me._AllowMultiActivation
	End Get
End Property
Private _AllowMultiActivation As Boolean = False
#End Region

#Region "Functions"
''' <summary>
''' Adjusts the appearance according to the sensitivity action type.  Useful in Threading Mode.
''' </summary>
Public Sub ProcessConfigurationChange()
	Try
		Select Case Me.ActionType
			Case ConfigurationChangeTypes.Activate

			Case ConfigurationChangeTypes.Deactivate

		End Select
	Catch ex As Exception
		Me.OccuredException = ex
		' Only the first stack trace is kept; a non-blank LastStackTrace is left as is.
		If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
	End Try
End Sub
#End Region

#Region "Hidden Functions"
	''' <summary>
	''' Creates and activates a copy of the source VeltaNoOpation.
	''' </summary>
	''' <param name="NoUpdate">Set to True for no ConfigurationTools Raise_ConfigurationChanged calling.</param>
	Private Overloads Sub Activate(Optional ByVal NoUpdate As Boolean = False)
		' With Ctrl held or AllowMultiActivation set, the baseline option is left alone. Otherwise
		' the baseline option from the configuration tools is deactivated first.
		If My.Computer.Keyboard.CtrlKeyDown Or Me.AllowMultiActivation Then Me.Deactivate(True) _
		Else Me.SourceOption.ConfigurationTools(Nothing, False).BaseLineOption.Deactivate(True)
		
		' The baseline option goes no further than the deactivation step above.
		If Me.SourceOption.IsBaseLineOption Then Return
		If Me.SourceOption.ParentOption IsNot Nothing Then
			' Within an option family, the other sub-options are deactivated so that only one
			' member stays active.
			If Me.SourceOption.ParentOption.IsOptionFamily Then
				For Each subOption As VeltaNoOption In Me.SourceOption.ParentOption.SubOptions.List
					If subOption Is Me.SourceOption Then Continue For
					subOption.Deactivate(True)
				Next
			End If
		End If
		Dim optionInclusion As New VeltaNoOptionInclusionObject(Me.SourceOption, False)
		Dim KT As VeltaNoConfigurationTools = Me.SourceOption.ConfigurationTools(Me.SourceOption, False)
		' NoUpdate skips the configuration-changed event and only resets the validation status of
		' the root object.
		If Not NoUpdate Then
			KT.Raise_ConfigurationChanged()
		Else
			Dim RootObject As VeltaNoObject = Me.SourceOption.RootObject
			RootObject.ResetValidationStatus((Nothing), Nothing)
		End If
	End Sub

	Private Sub Deactivate(Optional ByVal NoUpdate As Boolean = False)
	End Sub
#End Region
End Class
