' Stand-in for the import service "Sydes ImEx", run under Mono: while it runs, it takes each
' package that lands in the import folder (DirImportReferentiel), reads its entries and deletes it.
' A file that it cannot read as a zip stays.
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports Microsoft.Win32

Module Program
    Sub Main()
        Dim dirImport As String = Registry.LocalMachine.OpenSubKey("Software\LorriRa\Sydes ImEx").GetValue("DirImportReferentiel")
        Console.WriteLine("ImEx: import folder " & dirImport)
        Do
            For Each package As String In Directory.GetFiles(dirImport)
                Try
                    Using archive As ZipArchive = ZipFile.OpenRead(package)
                        For Each entry As ZipArchiveEntry In archive.Entries
                            Using content As Stream = entry.Open()
                                content.CopyTo(Stream.Null)
                            End Using
                            Console.WriteLine("ImEx: " & Path.GetFileName(package) & " : " & entry.FullName & " (" & entry.Length & " bytes)")
                        Next
                    End Using
                    File.Delete(package)
                    Console.WriteLine("ImEx: " & Path.GetFileName(package) & " imported")
                Catch ex As InvalidDataException
                Catch ex As IOException
                End Try
            Next
            Thread.Sleep(500)
        Loop
    End Sub
End Module
