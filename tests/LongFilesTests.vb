Imports System.IO
Imports PrivaTor
Imports Xunit

' Runs LongFiles as a front end does, on a tree under the temp folder. Paths that LongFiles gives
' back are written with "\", so the tree's own paths are kept in that form too.
Public Class LongFilesTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "lf_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Deep As String = Root & "\" & New String("a"c, 120) & "\" & New String("b"c, 120)
    Private ReadOnly LongFile As String = Deep & "\long_first_file.txt"
    Private ReadOnly SubFile As String = Deep & "\sub\long_second_file.txt"
    Private ReadOnly Recycled As String = Root & "\$RECYCLE.BIN\" & New String("c"c, 250) & "\recycled.txt"

    Public Sub New()
        For Each f In {LongFile, SubFile, Recycled, Root & "\short.txt"}
            Directory.CreateDirectory(Path.GetDirectoryName(Disk(f)))
            File.WriteAllText(Disk(f), f)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Shared Function Disk(ByVal p As String) As String
        Return p.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ' Starts a background scan and polls it as a front end does; gives the status it ends in.
    Private Shared Function Scan(ByVal lf As LongFiles, ByVal folder As String) As String
        lf.GetAll256FilesfromDir(folder)
        Dim waited As Integer = 0
        While lf.LFStatus <> "Completed" AndAlso lf.LFStatus <> "Error" AndAlso waited < 10000
            Threading.Thread.Sleep(20)
            waited += 20
        End While
        Return lf.LFStatus
    End Function

    <Fact>
    Public Sub TreeScanInBackgroundFindsEachLongFileOnce()
        Dim lf As New LongFiles
        Assert.Equal("Completed", Scan(lf, Root))
        Assert.Equal(100, lf.LFProgress)
        Dim found = lf.GetAll256Files().ToList()
        found.Sort()
        Assert.Equal({LongFile, SubFile}, found)
        ' A second scan on the same instance gives only what is there now.
        File.Delete(Disk(SubFile))
        Assert.Equal("Completed", Scan(lf, Root))
        Assert.Equal({LongFile}, lf.GetAll256Files())
        ' A folder that cannot be read ends the scan in an error, not in Completed.
        Assert.Equal("Error", Scan(lf, Root & "\missing"))
        Assert.Contains("missing", lf.LFError)
    End Sub

    <Fact>
    Public Sub OneFolderGivesOnlyItsOwnLongFiles()
        Assert.Equal({LongFile}, New LongFiles().GetLongFilesfromDir(Deep))
    End Sub

    <Fact>
    Public Sub LongFilePathSplitsIntoFolderAndName()
        Dim lf As New LongFiles
        Dim found = lf.GetLongFilesfromDir(Deep)
        Assert.Equal({Deep & "\", "long_first_file.txt"}, lf.GetLongFileNameDirfromPath(found(0)))
        Assert.Equal({"", ""}, lf.GetLongFileNameDirfromPath(Deep & "\missing.txt"))
    End Sub

    <Fact>
    Public Sub CopyToTempCutsTheNameAndNumbersAClash()
        File.WriteAllText(Disk(Deep & "\long_firm_file.txt"), "second")
        Dim temp As String = Root & "\temp"
        Dim lf As New LongFiles
        Assert.Equal(temp & "\long_fir.txt", lf.MoveFilestoTemp(Deep, temp, "long_first_file.txt", 8))
        Assert.Equal(LongFile, File.ReadAllText(Disk(temp & "\long_fir.txt")))
        Assert.Equal(temp & "\long_fir(1).txt", lf.MoveFilestoTemp(Deep, temp, "long_firm_file.txt", 8))
        Assert.Equal("second", File.ReadAllText(Disk(temp & "\long_fir(1).txt")))
        ' A path no longer than the length keeps the name, in the temp folder.
        Assert.Equal(temp & "\short.txt", lf.MoveFilestoTemp(Root, temp, "short.txt", 1000))
        Assert.Equal(Root & "\short.txt", File.ReadAllText(Disk(temp & "\short.txt")))
        ' A name without an extension is cut and numbered too.
        File.WriteAllText(Disk(Deep & "\long_noext_file"), "third")
        Assert.Equal(temp & "\long_noe", lf.MoveFilestoTemp(Deep, temp, "long_noext_file", 8))
        Assert.Equal("third", File.ReadAllText(Disk(temp & "\long_noe")))
        Assert.Equal(temp & "\long_noe(1)", lf.MoveFilestoTemp(Deep, temp, "long_noext_file", 8))
    End Sub

    <Fact>
    Public Sub WriteLogAppendsAndNeverThrows()
        Dim lf As New LongFiles
        lf.WriteLog("nowhere")
        lf.strLog = Disk(Root & "\run.log")
        lf.WriteLog("first entry")
        lf.WriteLog("second entry")
        Dim lines = File.ReadAllLines(lf.strLog)
        Assert.Equal(2, lines.Length)
        Assert.EndsWith(" second entry", lines(1))
    End Sub
End Class
