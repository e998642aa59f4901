''' <summary>
''' Resets the session's cached values, on a worker thread unless another process is already
''' running.
''' </summary>
Public Class SkyCadGlobalResetCashedValuesThreadingProcess
    Inherits SkyCadThreadingProcess

    Public Sub New(ByVal Session As SkyCadSession)
        MyBase.New("Processing...")

        _Session = Session
        ' A Nothing session makes the constructor return without starting anything.
        If Me.Session Is Nothing Then Exit Sub
        _LocalThread = New Threading.Thread(AddressOf ResetGlobalCachedValues)


        Select Case True
            Case SkyCadThreadingProcess.ThreadingInProcess
                Me.ResetGlobalCachedValues()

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


    Private ReadOnly Property Session() As SkyCadSession
        Get
            Return _Session
        End Get
    End Property

    Public Sub ResetGlobalCachedValues()
        Try
            ' Errors are stored so the constructor can rethrow them after the worker ends.
            Me.Session.ResetCashedValuesForSession(True, Nothing)
        Catch ex As Exception
            Me.OccuredException = ex
            If SkyCadGlobalStuff.Session.LastStackTrace.Trim = "" Then SkyCadGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub
End Class
