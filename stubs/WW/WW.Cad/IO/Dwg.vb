' Stand-in for DwgWriter and DwgReader of WW.Cad.IO in the commercial DWG/DXF library WW.Cad.dll.
' DWG is a closed binary format that no package served here writes or reads. DwgWriter therefore
' writes the same ASCII DXF content as DxfWriter under the name it is given (".dwg"), and DwgReader
' reads such a file back; a real binary DWG file (it starts with "AC10") makes DwgReader throw a
' NotSupportedException, which the program's import reports as a read error.

Namespace WW.Cad.IO

    Public NotInheritable Class DwgWriter
        Private Sub New()
        End Sub

        ''' <summary>Writes the model as DXF text to the file.</summary>
        Public Shared Sub Write(filePath As String, model As DxfModel)
            DxfWriter.Write(filePath, model)
        End Sub
    End Class

    Public NotInheritable Class DwgReader
        Private Sub New()
        End Sub

        ''' <summary>Reads a file written by DwgWriter; a binary DWG file is refused.</summary>
        Public Shared Function Read(filePath As String) As DxfModel
            Dim Start(3) As Byte
            Dim Count As Integer
            Using Stream As System.IO.FileStream = System.IO.File.OpenRead(filePath)
                Count = Stream.Read(Start, 0, Start.Length)
            End Using
            If Count = Start.Length AndAlso System.Text.Encoding.ASCII.GetString(Start) = "AC10" Then
                Throw New NotSupportedException("Binary DWG files cannot be read by this stand-in of the DWG/DXF library: save the drawing as DXF and import that file.")
            End If
            Return DxfReader.Read(filePath)
        End Function
    End Class

End Namespace
