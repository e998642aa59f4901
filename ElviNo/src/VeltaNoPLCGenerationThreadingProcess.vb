' Runs PLC schematic generation for a set of pending PLC IOs on a single-threaded-apartment worker
' thread, while the constructor keeps the UI alive and waits for it to end. For each IO,
' GeneratePLCSchematics finds or creates the required location and owner PLC by name, creates
' sheets, and pastes a copy of the IO's module block onto the first new sheet. It then assigns the
' IO to the pasted module. The shared VeltaNoThreadingProcess.ThreadingInProcess flag decides
' between two paths: start the thread and poll it, or run inline on the caller's thread when
' another process is already running. Worker exceptions are stored in OccuredException, and on the
' thread path the constructor rethrows them.
Imports System.Threading

Partial Public Class VeltaNoPLCGenerationThreadingProcess
    Inherits VeltaNoThreadingProcess


    Public Sub New(ByVal SourceSelectedPendingIOs As VeltaNoDictionary)
        MyBase.New("Generating...")

        ' Must be assigned before VerifyIOGenerativeInfo, which reads the selection through
        ' SelectedPendingIOs.
        _SelectedPEndingIOs = SourceSelectedPendingIOs
        ' A failed check ends the constructor quietly: no thread is created, ThreadingInProcess is
        ' left alone and nothing is generated. Only a missing default sheet size shows a message.
        If Not VerifyIOGenerativeInfo() Then Exit Sub

        _LocalThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf GeneratePLCSchematics))
        ' The apartment state has to be set before Start; .NET throws a ThreadStateException once
        ' the thread has started.
        _LocalThread.SetApartmentState(ApartmentState.STA)

        ' GeneratePLCSchematics adds one per fully processed IO, so 3 IOs reach 3 of 3 only if
        ' every IO completes.
        Me.MaxProgressValue = SelectedPendingIOs.Count

        ' The flag is shared by every VeltaNoThreadingProcess subclass. When True, the work runs
        ' inline and the thread created above is never started.
        Select Case VeltaNoThreadingProcess.ThreadingInProcess
            Case False


                ' The flag is raised before Start, so any threading process created while this one
                ' runs takes the inline path.
                VeltaNoThreadingProcess.ThreadingInProcess = True
                LocalThread.Start()
                Try

                    ' Polls every 10 ms. DoEvents keeps the UI, including the progress bar,
                    ' responsive, and the constructor does not return until the worker has ended.
                    Do While True
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(10) 'Comment this to see the difference
                        If Not LocalThread.IsAlive Then Exit Do
                    Loop

                Catch ex As Exception
                    ' If DoEvents raises through an event handler, WaitForLocalThread is called
                    ' before the exception propagates.
                    WaitForLocalThread()
                    Throw
                Finally
                    ' Runs on both normal and exceptional exit, so the flag is always released and
                    ' the progress bar disposed on this path.
                    VeltaNoThreadingProcess.ThreadingInProcess = False
                    Me.ProgressBar.Dispose()
                End Try
                If Me.OccuredException IsNot Nothing Then
                    ' Throwing the stored object replaces its stack trace, which is why the worker
                    ' first copies ex.StackTrace into Session.LastStackTrace.
                    Throw Me.OccuredException
                End If


            Case True
                ' Runs synchronously on the caller's thread, with no polling loop.
                GeneratePLCSchematics()
        End Select

    End Sub

#Region "Generation"

    Private _SelectedPEndingIOs As VeltaNoDictionary
    Private ReadOnly Property SelectedPendingIOs() As VeltaNoDictionary
        Get
            Return _SelectedPEndingIOs
        End Get
    End Property

    ''' <summary>
    ''' Preconditions, each returning False: the current library needs a default connection, the
    ''' selection must be non-empty, and its first item must be a VeltaNoPLCIO. That IO's root needs
    ''' a default sheet size, and every IO needs a graphical module block and a ConnectedTo.
    ''' </summary>
    Private Function VerifyIOGenerativeInfo() As Boolean
        If VeltaNoGlobalStuff.Session.CurrentLibrary.DefaultConnection Is Nothing Then Return False
        If Me.SelectedPendingIOs.Count = 0 Then Return False
        ' Only the first item's root is checked, and generation uses that same root for every IO.
        Dim LocalIO As VeltaNoPLCIO = TryCast(Me.SelectedPendingIOs.List(0), VeltaNoPLCIO)
        If LocalIO Is Nothing Then Return False


        If LocalIO.RootWorkObject.DefaultSheetSize Is Nothing Then
            LocalIO.Session.ShowMessage("The Project you are working with must have a Default sheet size defined." & "<br><br>Generation cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        'Verifies that all IO's have their block and Module Block parents
        For Each Item As VeltaNoPLCIO In Me.SelectedPendingIOs.List
            ' Each item must be a VeltaNoPLCIO, or For Each throws. The module block must be
            ' graphical, because the pasted copy is later cast to VeltaNoGraphicalPLCModule.
            If Item.ModuleBlock Is Nothing = True Then Return False
            If TryCast(Item.ModuleBlock, VeltaNoGraphicalPLCModule) Is Nothing = True Then Return False
            If Item.ConnectedTo Is Nothing = True Then Return False
        Next

        Return True

    End Function


    ''' <summary>
    ''' IOs are processed in list order. An exception stops the loop, while Exit Sub on an empty
    ''' sheet or paste result ends the run without setting OccuredException; either way, IOs already
    ''' done stay generated.
    ''' </summary>
    Public Sub GeneratePLCSchematics()

        Try
            ' Every IO is generated into this root, taken from the first item.
            Dim LocalIO As VeltaNoPLCIO = CType(Me.SelectedPendingIOs.List(0), VeltaNoPLCIO)
            Dim RootWorkObject As VeltaNoWorkObject = LocalIO.RootWorkObject

            For Each CurrentIO As VeltaNoPLCIO In Me.SelectedPendingIOs.List


                ' Both helpers return Nothing for a blank name. A blank owner PLC therefore sets
                ' CurrentPLC to Nothing before sheets are created.
                Dim CurrentLocation As VeltaNoLocation = EnsureRequiredLocationIsCreated(RootWorkObject, CurrentIO.RequiredLocation)
                Dim CurrentOwnerPLC As VeltaNoPLC = EnsureRequiredPLCIsCreated(RootWorkObject, CurrentIO.RequiredOwnerPLC)

                'Sets the PLC to generate as current one.
                RootWorkObject.CurrentPLC = CurrentOwnerPLC

                'Associates the PLC With the required location
                If CurrentLocation IsNot Nothing AndAlso CurrentOwnerPLC IsNot Nothing Then
                    ' The location is linked only when both the location and the PLC exist.
                    CurrentOwnerPLC.AssignToLocation(CurrentLocation)
                End If


                ' Sheets are created for the PLC just made current, and only the first returned
                ' sheet is used.
                Dim Result As VeltaNoDictionary = RootWorkObject.CreateSheets

                ' Exit Sub rather than a skip, so the remaining IOs are not processed.
                If Result Is Nothing Then Exit Sub
                If Result.Count = 0 Then Exit Sub

                'Access to the sheet
                Dim CurrentSheet As VeltaNoSheet = TryCast(Result.List(0), VeltaNoSheet)

                If CurrentSheet Is Nothing Then Exit Sub


                'Making a copy a pasting it.
                CurrentIO.ModuleBlock.InternalCopy()
                ' Pastes the module block copied just above. Its first pasted object is cast
                ' below, and CType throws into the Catch if it is not a graphical PLC module.
                Dim PastedObjects As List(Of VeltaNoObject) = CurrentSheet.Paste(True, True, True, Nothing)

                If PastedObjects Is Nothing Then Exit Sub
                If PastedObjects.Count = 0 Then Exit Sub

                ' A blank name leaves the pasted module's work ID unchanged.
                Dim RequiredModuleName As String = CurrentIO.RequiredModuleName.Trim
                Dim CurrentPLCGraphicalModule As VeltaNoGraphicalPLCModule = CType(PastedObjects(0), VeltaNoGraphicalPLCModule)
                ' Holds only the current IO, so each pasted module receives exactly one IO.
                Dim IOsToAssociate As New VeltaNoDictionary
                IOsToAssociate.Add(CurrentIO, "")
                CurrentPLCGraphicalModule.AssignIOsToModule(VeltaNoGlobalStuff.Session.CurrentLibrary, IOsToAssociate)

                If RequiredModuleName <> "" Then
                    CurrentPLCGraphicalModule.RepresentedPLCModule.WorkIDProperty.SetValue(CurrentPLCGraphicalModule.RepresentedPLCModule, RequiredModuleName, True, False)
                End If

                Me.CurrentProgressValue += 1

            Next


        Catch ex As Exception
            Me.OccuredException = ex
            ' LastStackTrace is written only while it is blank, so the first recorded trace wins.
            If VeltaNoGlobalStuff.Session.LastStackTrace.Trim = "" Then VeltaNoGlobalStuff.Session.LastStackTrace = ex.StackTrace
        End Try



    End Sub

    ''' <summary>
    ''' Matching is trimmed and case-insensitive, and the first match in AllWorkObjects order wins:
    ''' " plant a " matches a location named "Plant A". A blank name returns Nothing, and a Nothing
    ''' name throws on Trim.
    ''' </summary>
    Private Function EnsureRequiredLocationIsCreated(ByVal RootWorkObject As VeltaNoWorkObject, ByVal RequiredLocation As String) As VeltaNoLocation
        If RequiredLocation.Trim = "" Then Return Nothing

        For Each CurrentWorkObject As VeltaNoWorkObject In RootWorkObject.AllWorkObjects(Nothing, False, False).List
            Dim CurrentLocation As VeltaNoLocation = TryCast(CurrentWorkObject, VeltaNoLocation)
            If CurrentLocation IsNot Nothing Then
                If CurrentLocation.Name.Trim.ToUpper = RequiredLocation.Trim.ToUpper Then Return CurrentLocation
            End If
        Next

        'No Location with this name found, create a new one
        Dim ReturnLocation As VeltaNoLocation = TryCast(VeltaNoWorkObject.CreateNewWorkObject(RootWorkObject, "Location", Nothing, False), VeltaNoLocation)

        ' Stores the untrimmed argument. Later lookups trim both sides, so it still matches.
        If ReturnLocation IsNot Nothing Then ReturnLocation.Name = RequiredLocation
        Return ReturnLocation

    End Function

    ''' <summary>
    ''' Same search as for locations, but compares each PLC's work ID value instead of a Name.
    ''' </summary>
    Private Function EnsureRequiredPLCIsCreated(ByVal RootWorkObject As VeltaNoWorkObject, ByVal RequiredOwnerPLC As String) As VeltaNoPLC
        If RequiredOwnerPLC.Trim = "" Then Return Nothing

        For Each CurrentWorkObject As VeltaNoWorkObject In RootWorkObject.AllWorkObjects(Nothing, False, False).List
            Dim CurrentPLC As VeltaNoPLC = TryCast(CurrentWorkObject, VeltaNoPLC)
            If CurrentPLC IsNot Nothing Then
                If CurrentPLC.WorkIDProperty.GetValue(CurrentPLC, True).Trim.ToUpper = RequiredOwnerPLC.Trim.ToUpper Then Return CurrentPLC
            End If
        Next

        'No PLC with this name found, create a new one
        Dim ReturnPLC As VeltaNoPLC = TryCast(VeltaNoWorkObject.CreateNewWorkObject(RootWorkObject, "PLC", Nothing, False), VeltaNoPLC)

        ' If CreateNewWorkObject does not yield a VeltaNoPLC, Nothing is returned and no ID is
        ' set.
        If ReturnPLC IsNot Nothing Then ReturnPLC.WorkIDProperty.SetValue(ReturnPLC, RequiredOwnerPLC, True, False)
        Return ReturnPLC

    End Function


#End Region

End Class
