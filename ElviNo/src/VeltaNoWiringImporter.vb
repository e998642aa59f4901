' Imports a PLC IO list from a semicolon-delimited text file into a PLC. ImportWiringFromFile
' resolves the file, asking the user through a dialog if needed, and rejects Excel extensions. It
' then picks the target PLC and hands it to ImportFromCSV, which creates one IO per data row whose
' type names a known class.
Imports ElviNo.VeltaNoPLC
Imports ElviNo.VeltaNoWorkObject

Public Class VeltaNoWiringImporter

    ''' <summary>
    ''' Returns False when no file is chosen, the file does not exist, it is .xls or .xlsx, or no
    ''' PLC can be found; otherwise it returns ImportFromCSV's result.
    ''' </summary>
    Public Shared Function ImportWiringFromFile(ByVal CurrentProject As VeltaNoWorkObject, Optional ByVal FilePath As String = "") As Boolean

        If System.IO.File.Exists(FilePath) = False Then
            FilePath = VeltaNoGlobalStuff.Session.ActiveUI.ShowOpenFileDialog("", "", "")
        End If

        If FilePath Is Nothing Then Return False
        If System.IO.File.Exists(FilePath) = False Then Return False

        ' Uppercased so ".xlsx" and ".XLSX" are treated alike.
        Dim LocalExtension As String = IO.Path.GetExtension(FilePath).Trim.ToUpper

        Select Case LocalExtension
            Case ".XLS", ".XLSX"
                Return False
            Case Else
                ' The list is read into the PLC itself, or into the current PLC of the project.
                Dim CurrentPLC As VeltaNoPLC = TryCast(CurrentProject, VeltaNoPLC)
                If CurrentPLC Is Nothing Then
                    ' Falls back to the project itself when it has no root.
                    Dim RootWorkObject As VeltaNoWorkObject = If(CurrentProject.RootWorkObject, CurrentProject)
                    CurrentPLC = RootWorkObject.CurrentPLC
                End If
                If CurrentPLC Is Nothing Then Return False
                Return ImportFromCSV(CurrentPLC, FilePath)
        End Select

    End Function

    ''' <summary>
    ''' Row format: a header row that is skipped, then "type;id" rows, e.g. "DI;X1.0" creates an IO
    ''' of type DI with ID X1.0 if a class named DI exists. Unknown types are skipped silently, and
    ''' the result is True even when no IO was created.
    ''' </summary>
    Private Shared Function ImportFromCSV(ByVal CurrentPLC As VeltaNoPLC, ByVal FilePath As String) As Boolean
        'Attempts to loads csv file and import it.
        Using ImportedFile As New Microsoft.VisualBasic.FileIO.TextFieldParser(FilePath)

            'In this case Xls should be converted to csv format before beeing loaded.

            ImportedFile.TextFieldType = FileIO.FieldType.Delimited
            ImportedFile.SetDelimiters(";")
            ' Despite the name, True means the header has already been consumed; the first row
            ' only flips it.
            Dim IsHeaderline As Boolean = False

            Try
                Do While Not ImportedFile.EndOfData
                    Try
                        ' A row with fewer than two fields throws. This shows the message and
                        ' stops reading, and the function returns False.
                        Dim CurrentRow As String() = ImportedFile.ReadFields
                        If IsHeaderline = True Then
                            Dim IOType As String = CurrentRow(0)
                            Dim IOID As String = CurrentRow(1)
                            Dim CurrentClass As VeltaNoClass = CurrentPLC.Environment.GetClassByName(IOType)
                            If CurrentClass IsNot Nothing Then
                                ' Each IO is created with the fixed class name "I-O"; the row's
                                ' first field goes only into Type.
                                Dim CreatedIO As New VeltaNoPLCIO(CurrentPLC, "I-O", False, False, False, False, Nothing)
                                CreatedIO.Type = IOType
                                CreatedIO.IdentificationCode.Value = IOID
                            End If
                        Else
                            IsHeaderline = True
                        End If
                    Catch ex As Exception
                        ' Also reached by malformed lines and IO creation errors. IOs created from
                        ' earlier rows are kept.
                        VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read IO list.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End Try
                Loop

            Catch ex As Exception
                ' Catches errors outside the per-row Try, such as those raised by EndOfData.
                VeltaNoGlobalStuff.Session.ShowMessage("An error occured trying to read the excel document." & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Finally
                If ImportedFile IsNot Nothing Then ImportedFile.Close()
            End Try


        End Using

        ' Reached only after every row was read without error.
        Return True

    End Function

End Class
