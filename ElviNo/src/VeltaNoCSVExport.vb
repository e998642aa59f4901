' Exports the grid that GetGridArray builds for a source object into a CSV file the user picks,
' then opens that file. The chosen path is forced to a .csv extension, each cell is quoted and
' joined with Session.CSVDelimiter, and rows are joined with CRLF. The whole text is built in
' memory and written in one call, and the file is opened only if writing raised no exception.
Imports System.Windows.Forms

Public Class VeltaNoCSVExport
    Inherits VeltaNoDocumentExport

    Public Sub New(ByVal BlankCreationFlag As VeltaNoBlankObjectCreationFlag)
        MyBase.New(BlankCreationFlag)
    End Sub

    ''' <summary>
    ''' This constructor creates a new CSV export for the given explorer query.
    ''' </summary>
    ''' <param name="FromDerivedClass">This variable states if the item creation is being requested from a derived class or not.</param>
    Public Sub New(ByVal AssociatedExplorerQuery As VeltaNoExplorerQuery,
                    Optional ByVal IsSystem As Boolean = False,
                    Optional ByVal [ReadOnly] As Boolean = False,
                    Optional ByVal FromDerivedClass As Boolean = False)

        ' The base always receives True for its own FromDerivedClass argument; the child-added
        ' event is raised below only when this class is the one being constructed.
        MyBase.New(AssociatedExplorerQuery, IsSystem, [ReadOnly], True)

        If Not FromDerivedClass Then
            'Raise the object constructed event.
            Me.Parent.RaiseEvent_ObjectChildAdded(Me)
        End If

    End Sub

    Public Overrides Sub GenerateExportDocument(ByVal SourceObject As VeltaNoObject)

        'Get the path.
        If Session.ActiveUI Is Nothing Then
            Exit Sub
        End If

        Dim InitialFilePath = ""
        If SourceObject.RootWorkObject IsNot Nothing Then
            ' The proposed file name combines the root work object's label and the query name,
            ' e.g. "Pump room [Cables]"; without a root work object it stays empty.
            InitialFilePath = SourceObject.RootWorkObject.DisplayedLabel(False) & " [" & Me.ParentQuery.Name & "]"
        End If
        Dim CSVFilePath = Session.ActiveUI.ShowSaveAsFileDialog("", InitialFilePath, "CSV Files (*.csv)|*.csv")
        ' A cancelled dialog, which returns Nothing or a blank path, ends the export with no
        ' message.
        If CSVFilePath Is Nothing OrElse CSVFilePath.Trim = "" Then Exit Sub

        'Make sure the extension is .csv.
        Dim ParentDirectory = System.IO.Directory.GetParent(CSVFilePath).FullName
        Dim NewFileName = System.IO.Path.GetFileNameWithoutExtension(CSVFilePath)
        ' Any typed extension is replaced, e.g. C:\Out\list.txt and C:\Out\list both become
        ' C:\Out\list.csv.
        CSVFilePath = ParentDirectory & System.IO.Path.DirectorySeparatorChar & NewFileName & ".csv"

        'Get the values.
        Dim CSVArray = GetGridArray(SourceObject)

        'Process the quotes.
        Dim CSVString = ""
        ' A query with no results gives no array (Nothing), and the file is written empty.
        For RowIndex = 0 To If(CSVArray Is Nothing, -1, CSVArray.GetUpperBound(0))
            Dim CurrentLine = ""
            For ColumnIndex = 0 To CSVArray.GetUpperBound(1)
                If ColumnIndex > 0 Then
                    CurrentLine &= Session.CSVDelimiter
                End If
                ' Cells that are not strings, including Nothing, are written as an empty quoted
                ' field.
                Dim CurrentItemString = TryCast(CSVArray(RowIndex, ColumnIndex), String)
                If CurrentItemString Is Nothing Then CurrentItemString = ""
                CurrentItemString = CurrentItemString.Replace(cstNoSuchQueryError, "")
                ' Embedded double quotes are doubled before the field is wrapped in quotes, so a
                ' cell 5" pipe is written as "5"" pipe".
                CurrentItemString = CurrentItemString.Replace("""", """""")
                CurrentLine &= """" & CurrentItemString & """"
            Next
            ' The separator goes before every row after the first, so the file has no trailing
            ' line break.
            If RowIndex > 0 Then
                CSVString &= vbCrLf
            End If
            CSVString &= CurrentLine
        Next

        'Save the text in a file.
        Dim objReader As System.IO.StreamWriter = Nothing
        Dim ExceptionOccured As Boolean = False
        Try

            If System.IO.File.Exists(CSVFilePath) Then System.IO.File.Delete(CSVFilePath)
            objReader = New System.IO.StreamWriter(CSVFilePath)
            objReader.Write(CSVString)
            Exit Try

        Catch ex As Exception

            Session.ShowMessage("An error occured trying to export to CSV." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ExceptionOccured = True

        Finally

            ' Runs whether or not the write failed; closing flushes the buffered text to the file.
            If objReader IsNot Nothing Then
                objReader.Close()
                objReader.Dispose()
            End If

        End Try

        If Not ExceptionOccured Then

            'Open with Excel.
            Try

                ' Starts the file through the shell, so the application registered for .csv files
                ' opens it.
                System.Diagnostics.Process.Start(CSVFilePath)

            Catch ex As Exception

                VeltaNoGlobalStuff.Session.ShowMessage("There was an issue starting Excel." & vbCrLf & vbCrLf & "Error detail: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try

        End If

        Return

    End Sub

End Class
