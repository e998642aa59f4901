''' <summary>
''' Copies every item selected in the active UI. InitiatingObject only supplies the session.
''' </summary>
Public Class VeltaNoUserCopyThreadingProcess
    Inherits VeltaNoThreadingProcess

    ''' <summary>
    ''' Runs ProcessCopy inline when another threading process is already active or when the
    ''' clipboard's NoneAsynchronusPaste is set. Otherwise it runs ProcessCopy on a worker thread
    ''' while this thread pumps UI messages. An exception stored by ProcessCopy is rethrown before
    ''' the constructor returns.
    ''' </summary>
    Public Sub New(ByVal InitiatingObject As VeltaNoObject)

        MyBase.New("Copying...")

        _InitiatingObject = InitiatingObject
        _LocalThread = New Threading.Thread(AddressOf ProcessCopy)


        ' Select Case True takes the first case that holds, so an active process decides before
        ' the clipboard flag is read.
        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.ProcessCopy()

            Case VeltaNoGlobalStuff.Session.ClipBoard.NoneAsynchronusPaste
                Me.ProcessCopy()

            Case Else
                ' The flag is set before the worker starts, so any threading process started from
                ' a message handled by DoEvents runs inline instead of starting a second worker.
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try
                    ' The loop polls every 10 ms and ends as soon as the worker thread is no
                    ' longer alive.
                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    ' The flag is cleared and the progress bar is disposed whether or not the loop
                    ' threw.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

                If Me.OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If

        End Select
        ' Inline runs reach this check too. After a threaded run that stored an exception, the
        ' Throw above has already left.
        If Me.OccuredException IsNot Nothing Then Throw Me.OccuredException


    End Sub

    Private _InitiatingObject As VeltaNoObject
    Private ReadOnly Property InitiatingObject() As VeltaNoObject
        Get
            Return _InitiatingObject
        End Get
    End Property

    Public Sub ProcessCopy()
        Try
            ' Stops at the first failing item. The exception is stored and rethrown by the
            ' constructor.
            For Each i As VeltaNoInterfaces.IVeltaNoUIItem In InitiatingObject.Session.ActiveUI.SelectedVeltaNoUIItems.InnerList
                ' Every item in the selection is copied through its source object.
                i.SourceVeltaNoObject.Copy(False, True)
            Next
        Catch ex As Exception
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class
