''' <summary>
''' Copies every item selected in the active UI. InitiatingObject only supplies the session.
''' </summary>
Public Class SkyCadUserCopyThreadingProcess
    Inherits SkyCadThreadingProcess

    Public Sub New(ByVal InitiatingObject As SkyCadObject)

        MyBase.New("Copying...")

        _InitiatingObject = InitiatingObject
        _LocalThread = New Threading.Thread(AddressOf ProcessCopy)


        Select Case True
            Case SkyCadThreadingProcess.ThreadingInProcess
                Me.ProcessCopy()

            Case SkyCadGlobalStuff.Session.ClipBoard.NoneAsynchronusPaste
                Me.ProcessCopy()

            Case Else
                SkyCadThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try
                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit Do
                    Loop
                Catch ex As Exception

                Finally
                    SkyCadThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

                If Me.OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If

        End Select


    End Sub

    Private ReadOnly Property InitiatingObject() As SkyCadObject
        Get
            Return _InitiatingObject
        End Get
    End Property

    Public Sub ProcessCopy()
        Try
            ' Stops at the first failing item. The exception is stored and rethrown by the
            ' constructor.
            For Each i As SkyCadInterfaces.ISkyCadUIItem In InitiatingObject.Session.ActiveUI.SelectedSkyCadUIItems.InnerList
                i.SourceSkyCadObject.Copy(False, True)
            Next
        Catch ex As Exception
            Me.OccuredException = ex
            If SkyCadGlobalStuff.Session.LastStackTrace.Trim = "" Then SkyCadGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub

End Class
