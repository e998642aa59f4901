Imports System.Threading
''' <summary>
''' The VeltaNoRenumberingThreadingProcess class is used to renumber a VeltaNoWorkObject in Multi-Plexing mode.
''' </summary>
Public Class VeltaNoRenumberingThreadingProcess
    Inherits VeltaNoThreadingProcess

    ''' <summary>
    ''' Creates a new VeltaNoRenumberingThreadingProcess instance.
    ''' </summary>
    ''' <param name="SourceWorkObject">The VeltaNoWorkObject to renumber.</param>
    Public Sub New(ByVal SourceWorkObject As VeltaNoWorkObject, Optional ByVal RenumberStageName As String = Nothing)
		MyBase.New("Renumbering...")
		Me._SourceWorkObject = SourceWorkObject
		Me._RenumberStage = RenumberStageName
		' The thread is created before the null check. With no work object it is never started.
		Me._LocalThread = New Thread(AddressOf Me.RenumberStructure)
		If Me.SourceWorkObject Is Nothing Then Return
        ' A revision-locked structure shows a message and returns before any thread starts,
        ' without raising an exception.
        If SourceWorkObject.IsObjectRevisionLocked(SourceWorkObject.RootObject.ConfigurationTools(Nothing, False), False) = VeltaNoBaseObject.RevisionLockStatuses.Locked _
        Then
            SourceWorkObject.Session.ShowMessage(SourceWorkObject.RootObject.DisplayedLabel(False) & " is revision locked.  Can't run renumbering.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
		' This message is shown on the calling thread before renumbering begins.
		If SourceWorkObject.ModifyBuiltSystem Then SourceWorkObject.Session.ShowMessage(SourceWorkObject.Session.Messages.GetMessage("VeltaNoWorkObject_RenumberStructure"))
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
				If OccuredException IsNot Nothing Then
					' Throwing an existing exception object resets its StackTrace, so the worker's
					' trace is saved to the shared ExceptionStackTrace first.
					VeltaNoThreadingProcess.ExceptionStackTrace = Me.OccuredException.StackTrace
					Throw Me.OccuredException
				End If
			Case True
				' Nested calls renumber inline; failures are recorded in
				' OccuredException and then rethrown to the caller.
				Me.RenumberStructure()
				If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException
		End Select
	End Sub

#Region "Properties"
    ''' <summary>
    ''' Returns the source VeltaNoObject.
    ''' </summary>
    ''' <returns>the source VeltaNoObject.</returns>
    Public ReadOnly Property SourceWorkObject As VeltaNoWorkObject
        Get
            Return Me._SourceWorkObject
        End Get
    End Property
	Private _SourceWorkObject As VeltaNoWorkObject
    ''' <summary>
    ''' Gets the renumber stage to apply.
    ''' </summary>
    Public ReadOnly Property RenumberStage As String
        Get
            Return Me._RenumberStage
        End Get
    End Property
	Private _RenumberStage As String = Nothing
#End Region

#Region "Functions"
	''' <summary>
	''' Renumbers a VeltaNoWorkObject.  To be used in Threading Mode.
	''' </summary>
	Public Sub RenumberStructure()
		Try
			' RenumberStage is passed as given, including Nothing when no stage name was supplied.
			Me.SourceWorkObject.RenumberStructure(Me.RenumberStage)
		Catch ex As Exception
			Me.OccuredException = ex
			If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
		End Try
	End Sub
#End Region
End Class
