' Stand-in for the Windows-only long-path library (Microsoft.Experimental.IO), which NuGet does
' not serve. It holds only the members that LongFiles calls and does their work with System.IO.
' Like the library on Windows, it takes paths written with "\" (as LongFiles builds them) and
' gives entries back as the given path & "\" & the entry's name; "\" becomes this machine's
' separator before the disk is touched.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace Microsoft.Experimental.IO

    Public NotInheritable Class LongPathFile
        Public Shared Function Exists(ByVal path As String) As Boolean
            Return File.Exists(LongPathDirectory.Native(path))
        End Function

        Public Shared Sub Copy(ByVal sourcePath As String, ByVal destinationPath As String, ByVal overwrite As Boolean)
            File.Copy(LongPathDirectory.Native(sourcePath), LongPathDirectory.Native(destinationPath), overwrite)
        End Sub
    End Class

    Public NotInheritable Class LongPathDirectory
        Friend Shared Function Native(ByVal path As String) As String
            Return path.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        End Function

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return Directory.Exists(Native(path))
        End Function

        Public Shared Sub Create(ByVal path As String)
            Directory.CreateDirectory(Native(path))
        End Sub

        Public Shared Function EnumerateFiles(ByVal path As String, ByVal searchPattern As String) As IEnumerable(Of String)
            Return Directory.EnumerateFiles(Native(path), searchPattern).Select(Function(f) Entry(path, f))
        End Function

        Public Shared Function EnumerateDirectories(ByVal path As String, ByVal searchPattern As String) As IEnumerable(Of String)
            Return Directory.EnumerateDirectories(Native(path), searchPattern).Select(Function(d) Entry(path, d))
        End Function

        Private Shared Function Entry(ByVal path As String, ByVal found As String) As String
            Return path.TrimEnd("\"c) & "\" & System.IO.Path.GetFileName(found)
        End Function
    End Class

End Namespace
