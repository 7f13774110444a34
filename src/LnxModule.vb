' Packs a directory's contents into a UTF-8 zip archive with default compression and a fixed
' comment, saved into the caller's memory stream.
Option Strict On
Option Explicit On
Option Infer Off

Imports Ionic.Zip

Partial Module LnxModule

    Friend Sub CreateZip(sourceDir As String, ByRef ms As IO.MemoryStream)
        Using zip As New ZipFile(System.Text.Encoding.UTF8)
            zip.AddDirectory(sourceDir)
            zip.CompressionLevel = Ionic.Zlib.CompressionLevel.Default
            zip.Comment = "Logs PK"
            zip.Save(ms)
        End Using
    End Sub
End Module
