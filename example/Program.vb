Imports PrivaTor

' Plays the front end: scans a folder, copies each long-path file to a temp folder, logs each copy.
Module Program
    Sub Main(ByVal args() As String)
        Dim objLF As New LongFiles
        Dim strFile As String
        Dim strArr() As String
        Dim strCopy As String
        ' Needs three arguments in order: the folder to scan, the temp folder and a length; with
        ' fewer, it exits with code 1 before scanning.
        If args.Length < 3 Then
            Console.WriteLine("Usage: dotnet run --project example -- <folder> <temp folder> <length>")
            Environment.Exit(1)
        End If
        objLF.strLog = "LongFiles.log"
        objLF.GetAll256FilesfromDir(args(0))
        ' Polls every 200 ms until the status reads Completed or Error; the list of files is read
        ' only after that.
        While objLF.LFStatus <> "Completed" And objLF.LFStatus <> "Error"
            Console.WriteLine(objLF.LFStatus & " " & objLF.LFProgress & "%")
            Threading.Thread.Sleep(200)
        End While
        If objLF.LFStatus = "Error" Then
            Console.WriteLine(objLF.LFError)
            Environment.Exit(1)
        End If
        For Each strFile In objLF.GetAll256Files()
            Console.WriteLine(strFile)
            strArr = objLF.GetLongFileNameDirfromPath(strFile)
            ' The length is parsed with CLng, so a non-number throws here; a name cut to length 8
            ' turns "long_first_file.txt" into "long_fir.txt", and a clash with an existing file
            ' gets "(1)".
            strCopy = objLF.MoveFilestoTemp(strArr(0), args(1), strArr(1), CLng(args(2)))
            Console.WriteLine("  copied to " & strCopy)
            objLF.WriteLog(strFile & " copied to " & strCopy)
        Next
        Console.WriteLine(objLF.GetAll256Files().Length & " long files found")
    End Sub
End Module
