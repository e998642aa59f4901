''' <summary>
''' Replaces the drawing objects of every layout block of the given work objects by one image made
''' from their drawing, then saves each work object. The image is drawn by the main editor
''' (MakeLayoutImageFromLayoutContent), which holds the graphical display.
''' </summary>
Public Class VeltaNoLayoutsToImagesThreadingProcess
    Inherits VeltaNoThreadingProcess

    Public Sub New(ByVal WorkObjects As VeltaNoDictionary)
        MyBase.New("Converting...")
        If WorkObjects Is Nothing OrElse WorkObjects.Count = 0 Then Exit Sub
        _WorkObjects = WorkObjects
        ' Only the outermost process sets the progress range, so nested runs leave it alone.
        If VeltaNoThreadingProcess.ThreadingInProcess = False Then Me.MaxProgressValue = WorkObjects.Count + 1
        _LocalThread = New Threading.Thread(AddressOf ConvertLayoutsToImages)

        Select Case True
            Case VeltaNoThreadingProcess.ThreadingInProcess
                Me.ConvertLayoutsToImages()

            Case Else
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()

                Try
                    Do
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                        If LocalThread.IsAlive = False Then Exit Do
                    Loop
                Catch ex As Exception
                    WaitForLocalThread()
                    Throw
                Finally
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try

                If Me.OccuredException IsNot Nothing Then
                    Throw OccuredException
                End If
        End Select
    End Sub

    Private _WorkObjects As VeltaNoDictionary
    Private ReadOnly Property WorkObjects() As VeltaNoDictionary
        Get
            Return _WorkObjects
        End Get
    End Property

    ''' <summary>
    ''' The number of layout blocks converted.
    ''' </summary>
    Public ReadOnly Property ConvertedLayouts As Integer

    Public Sub ConvertLayoutsToImages()
        Try
            ' The editor is a UI class; its drawing method is reached late-bound.
            Dim Editor As Object = VeltaNoGlobalStuff.Session.CurrentEditor
            If Editor Is Nothing Then Exit Sub
            For Each CurrentWorkObject As VeltaNoWorkObject In WorkObjects.List
                Dim Converted As Boolean = False
                ' A copy is walked, as the conversion changes the layout blocks' children.
                For Each CurrentLayoutBlock As VeltaNoLayoutBlock In New VeltaNoDictionary(CurrentWorkObject.ChildrenLayouts).List
                    If Editor.MakeLayoutImageFromLayoutContent(CurrentLayoutBlock) Then
                        Converted = True
                        _ConvertedLayouts += 1
                    End If
                Next
                If Converted Then CurrentWorkObject.Save(True, True, False, False, False)
                CurrentProgressValue += 1
            Next
        Catch ex As Exception
            Me.OccuredException = ex
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try
    End Sub
End Class
