''' <summary>
''' Writes the installer's FilesToInstall package: an OPC package (System.IO.Packaging, the library
''' VeltaNoZipFile.ExtractToDirectory reads it with) holding one part for each line
''' "source file|path in the package" of the list file. Usage: WriteOpcPackage PACKAGE LISTFILE
''' </summary>
Module WriteOpcPackage

    Function Main(ByVal Args() As String) As Integer
        Dim PackageFilePath As String = Args(0)
        Dim ListFilePath As String = Args(1)

        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(PackageFilePath)))
        Using Opc As Package = Package.Open(PackageFilePath, FileMode.Create)
            For Each Line As String In File.ReadAllLines(ListFilePath)
                If Line.Trim = "" Then Continue For

                Dim Fields() As String = Line.Split("|"c)
                Dim PartUri As Uri = PackUriHelper.CreatePartUri(New Uri(Fields(1).Replace("\", "/"), UriKind.Relative))
                Dim Part As PackagePart = Opc.CreatePart(PartUri, "application/octet-stream", CompressionOption.Normal)

                Using Source As FileStream = File.OpenRead(Fields(0))
                    Using Target As Stream = Part.GetStream()
                        Source.CopyTo(Target)
                    End Using
                End Using
            Next
        End Using

        Return 0
    End Function

End Module
