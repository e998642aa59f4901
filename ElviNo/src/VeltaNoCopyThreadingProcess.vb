Imports System.Threading
Imports WW.Math
''' <summary>
''' The VeltaNoCopyThreadingProcess class is used to cope VeltaNoObject's in Multi-Plexing mode.
''' </summary>
Public Class VeltaNoCopyThreadingProcess
    Inherits VeltaNoThreadingProcess

''' <summary>
''' Creates a new VeltaNoCopyThreadingProcess instance.
''' </summary>
''' <param name="ParentObject">the parent VeltaNoObject of the VeltaNoClipBoard. </param>
''' <param name="CopiedSourceObjects">The copied VeltaNoObject's. </param>
''' <param name="ClonedObjectCollection">The cloned VeltaNoCloningDictionary's.</param>
''' <param name="WithOptions">True means that modified options will also be copied (and overrriden by the paste). False otherwise.</param>
Public Sub New(ByVal ParentObject As VeltaNoObject, ByVal CopiedSourceObjects As List(Of VeltaNoObject), ByRef ClonedObjectCollection As VeltaNoCloningDictionary, ByVal WithOptions As Boolean, ByVal ForCut As Boolean)
	MyBase.New("Copying...")
	Me._ParentObject = ParentObject
	Me._CopiedSourceObjects = CopiedSourceObjects
	' The ByRef argument is stored in a field. Reassigning the field later does not change the
	' caller's variable.
	Me._ClonedObjectCollection = ClonedObjectCollection
	Me._WithOptions = WithOptions
	Me._ForCut = ForCut
	Me._LocalThread = New Thread(AddressOf Me.Copy)

	' A nested process runs the copy inline on the calling thread. Failures are recorded in
	' OccuredException and rethrown after the copy.
	Select Case ThreadingInProcess
		Case True
			Me.Copy()
		Case Else
			' NoneAsynchronusPaste forces an inline copy even for the outermost process. No worker
			' starts and ThreadingInProcess stays unset; a failure is rethrown after the copy.
			Select Case VeltaNoGlobalStuff.Session.ClipBoard.NoneAsynchronusPaste
				Case True
					Me.Copy()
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
					' On the worker path, rethrown on the calling thread after the flag is
					' reset and the progress display is disposed.
					If OccuredException IsNot Nothing Then Throw Me.OccuredException
			End Select
	End Select
	If OccuredException IsNot Nothing Then Throw Me.OccuredException
End Sub

#Region "Properties"
''' <summary>
''' The parent VeltaNoObject of the VeltaNoClipBoard.
''' </summary>
''' <returns>the parent VeltaNoObject of the VeltaNoClipBoard.</returns>
Private ReadOnly Property ParentObject As VeltaNoObject
	Get
		Return Me._ParentObject
	End Get
End Property
Private _ParentObject As VeltaNoObject
''' <summary>
''' The copied VeltaNoObject's.
''' </summary>
''' <returns>The copied VeltaNoObject's.</returns>
Private ReadOnly Property CopiedSourceObjects As List(Of VeltaNoObject)
	Get
		Return Me._CopiedSourceObjects
	End Get
End Property
Private _CopiedSourceObjects As List(Of VeltaNoObject)
''' <summary>
'''  The cloned VeltaNoCloningDictionary's.
''' </summary>
''' <returns>the cloned VeltaNoCloningDictionary's.</returns>
Private ReadOnly Property ClonedObjectCollection As VeltaNoCloningDictionary
	Get
		Return Me._ClonedObjectCollection
	End Get
End Property
Private _ClonedObjectCollection As VeltaNoCloningDictionary
''' <summary>
''' True means that modified options will also be copied (and overrriden by the paste). False otherwise.
''' </summary>
''' <returns>True means that modified options will also be copied (and overrriden by the paste). False otherwise.</returns>
Private ReadOnly Property WithOptions As Boolean
	Get
		Return Me._WithOptions
	End Get
End Property
Private _WithOptions As Boolean
''' <summary>
''' The cloned VeltaNoObject's of the CopiedSourceObjects list.
''' </summary>
''' <returns>the cloned VeltaNoObject's of the CopiedSourceObjects list.</returns>
Public ReadOnly Property ClonedObjects As List(Of VeltaNoObject)
	Get
		Return Me._ClonedObjects
	End Get
End Property
Private _ClonedObjects As List(Of VeltaNoObject)
Private ReadOnly Property ForCut As Boolean
	Get
		Return Me._ForCut
	End Get
End Property
Private _ForCut As Boolean
#End Region

#Region "Functions"
''' <summary>
''' Copies a VeltaNoObject's (as reference) between 2 different instances of VeltaNoShape.
''' </summary>
Public Sub Copy()

	Try
		' If cloning throws, ClonedObjects stays Nothing and the exception is kept in
		' OccuredException.
		Me._ClonedObjects = VeltaNoClipBoard.CloneObjectsStructure(Me.ParentObject, Me.CopiedSourceObjects, VeltaNoClipBoard.CloningPurpose.ForCopy, Me._ClonedObjectCollection, Me.WithOptions, Me.ForCut)
	Catch ex As Exception
		Me.OccuredException = ex
		If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
	End Try

End Sub
#End Region
End Class
