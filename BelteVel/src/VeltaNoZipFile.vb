' Unpacks the parts of an Open Packaging Conventions zip into a folder, recreating each part's
' path as subfolders and skipping package metadata parts.
Imports System.IO.Packaging
Imports System.IO

Public Class VeltaNoZipFile

    Public Shared Sub ExtractToDirectory(ByVal ZippedFilePath As String, ByVal ExtractFolderPath As String)
        Dim OPC As Package
        Dim SubFiles As PackageRelationshipCollection
        Dim CurrentStreem As Stream
        Dim CurrentBytes() As Byte
        Dim DirectoryPath As String = ""
        Dim FilePath As String = ""
        Dim CurrentPackagePart As PackagePart


        ' OpenOrCreate with ReadWrite means a missing path creates an empty package, from which
        ' nothing is extracted, and the file must be writable.
        OPC = Package.Open(ZippedFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)

        Try
            For Each CurrentPackagePart In OPC.GetParts
                DirectoryPath = ""
                FilePath = ""

                DirectoryPath = CurrentPackagePart.Uri.OriginalString.Substring(1)

                Dim TmpDir As String
                ' For example, part URI /docs/a%20b.txt becomes \docs\a%20b.txt, and the %20
                ' replacement below then yields ExtractFolderPath\docs\a b.txt.
                TmpDir = "\" & DirectoryPath.Replace("/", "\")

                ' Filter Special files out
                If Path.GetExtension(DirectoryPath) <> ".psmdcp" And DirectoryPath.IndexOf("_rels") = -1 And Path.GetFileName(DirectoryPath) <> "[ContentType].xml]" Then
                    FilePath = ExtractFolderPath & TmpDir

                    CurrentStreem = CurrentPackagePart.GetStream()
                    ReDim CurrentBytes(CurrentStreem.Length - 1)
                    ' One Read call is expected to fill the buffer sized from the stream length.
                    CurrentStreem.Read(CurrentBytes, 0, CurrentBytes.Length)

                    FilePath = FilePath.Replace("%20", " ")

                    Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                    File.WriteAllBytes(FilePath, CurrentBytes)
                End If
            Next
        Catch ex As Exception
            ' Only the message survives, so the original exception type and stack trace are lost.
            Throw (New Exception(ex.Message))
        Finally
            ' Closing in Finally releases the package file on both success and failure.
            OPC.Close()
        End Try

    End Sub

End Class
