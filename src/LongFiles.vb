' Finds files whose full path is over 255 characters in a folder tree and copies single files into
' a target folder under a length limit, using the long-path API so paths over the normal limit can
' be read. A scan walks the tree with TreeScan, calling GetLongFilesfromDir for each folder, which
' adds rows to the shared table dt and then rebuilds the string array Coleccion from every row in
' dt. GetAll256FilesfromDir runs that scan on a background thread, so callers read LFStatus and
' LFProgress and fetch the array afterwards with GetAll256Files. MoveFilestoTemp copies one file
' and resolves name clashes through FileNameCreation, passing the folder and the chosen name
' through two Shared fields.
Imports System.IO
Imports Microsoft.Experimental.IO
Public Class LongFiles
    Dim DBPath As String
    Dim bDBOpen As Boolean
    Dim connstring As String
    Dim connstringtemp As String
    Dim AppFolder As String
    Dim lngSetID As Long
    Dim strExtension As String
    Dim strSecureKey As String
    Dim intEncryptMethod As Integer
    Dim AccessConnectTemp As String
    Dim TempDBPath As String
    Dim strSessionLog As String
    Dim strVersion As String
    Dim db As OleDb.OleDbConnection
    Dim strExchTempFolder As String
    Dim intDBType As Integer
    Dim sDBUser As String
    Dim sDBPass As String
    Dim sDBServer As String
    Dim sDBDatabase As String
    Dim strLastErrMsg As String

    Public objDT As New DataTable
    ''' <summary>
    ''' Suffix counter for clashing names; FileNameCreation raises it on each retry and
    ''' MoveFilestoTemp sets it back to 0 once a free name is found.
    ''' </summary>
    Public intFleCNT As Integer = 0
    ''' <summary>
    ''' Shared by all instances; FileNameCreation returns the name it last built through this field,
    ''' not through its recursive calls' return values.
    ''' </summary>
    Private Shared strFName As String
    ''' <summary>
    ''' Declared as Object, so calls such as dt.Rows.Add are late bound; it holds the ID, FileName
    ''' and DirectoryName columns added by DynamicDataTable.
    ''' </summary>
    Public dt As Object = New DataTable
    ''' <summary>
    ''' Destination folder set by MoveFilestoTemp and used by FileNameCreation on its recursive
    ''' checks.
    ''' </summary>
    Private Shared strFolName As String = ""
    Public objLongFile As LongPathFile
    Public objLongFolder As LongPathDirectory

    Public strLog As String = ""
    Public strLogFile As String = AppDomain.CurrentDomain.BaseDirectory

    Property ExchTempFolder() As String
        Get
            Return strExchTempFolder
        End Get
        Set(ByVal value As String)
            strExchTempFolder = value
        End Set
    End Property

    Property IsDBOpen() As Boolean
        Get
            Return bDBOpen
        End Get
        Set(ByVal value As Boolean)
            bDBOpen = value
        End Set
    End Property

    Property Version() As String
        Get
            Return strVersion
        End Get
        Set(ByVal value As String)
            strVersion = value
        End Set
    End Property

    Property SessionLog() As String
        Get
            Return strSessionLog
        End Get
        Set(ByVal value As String)
            strSessionLog = value
        End Set
    End Property

    Property strDBPath() As String
        Get
            Return DBPath
        End Get
        Set(ByVal value As String)
            DBPath = value
        End Set
    End Property

    Property Extension() As String
        Get
            Return strExtension
        End Get
        Set(ByVal value As String)
            strExtension = value
        End Set
    End Property

    Property LastError() As String
        Get
            Return strLastErrMsg
        End Get
        Set(ByVal value As String)
            strLastErrMsg = value
        End Set
    End Property


    Property SecureKey() As String
        Get
            Return strSecureKey
        End Get
        Set(ByVal value As String)
            strSecureKey = value
        End Set
    End Property

    Property SetID() As Long
        Get
            Return lngSetID
        End Get
        Set(ByVal value As Long)
            lngSetID = value
        End Set
    End Property

    Property EncryptMethod() As Integer
        Get
            Return intEncryptMethod
        End Get
        Set(ByVal value As Integer)
            intEncryptMethod = value
        End Set
    End Property

    Function AppendBS(ByVal strA As String) As String
        On Error Resume Next
        ' An empty string gives "\"; "C:\a" gives "C:\a\" and "C:\a\" comes back unchanged.
        If Right(strA, 1) <> "\" Then
            Return strA & "\"
        Else
            Return strA
        End If
    End Function

    Public Sub WriteLog(ByVal strMessage As String)
        Try
            Dim objWriter As System.IO.StreamWriter
            ' Each line is stamped with the current date and time and appended; any failure to
            ' create or write the file is ignored.
            If strLog IsNot Nothing Then
                If System.IO.File.Exists(strLog) = False Then
                    System.IO.File.Create(strLog).Close()
                End If
                strMessage = Date.Now.ToString & " " & strMessage
                objWriter = New System.IO.StreamWriter(strLog, True)
                objWriter.WriteLine(strMessage)
                objWriter.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub TreeScan(ByVal sDir As String)
        Dim strDirectory As String
        ' The folder's own files are listed first, then each subfolder is walked depth first.
        GetLongFilesfromDir(sDir)
        For Each strDirectory In LongPathDirectory.EnumerateDirectories(sDir, "*.*")
            ' Any path containing $RECYCLE.BIN is skipped with everything below it.
            If strDirectory.IndexOf("$RECYCLE.BIN") = -1 Then
                TreeScan(strDirectory)
                ' The recursive call above has already scanned this folder, so its files are found
                ' again here; the Find check in GetLongFilesfromDir keeps them from being added
                ' twice.
                GetLongFilesfromDir(strDirectory)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Status goes Started, Running, Completed with progress 0, 30, 100. Progress does not move
    ''' during the tree walk. A failing step, such as a folder that cannot be read, ends the scan
    ''' and the error goes to the caller. Each scan starts with an empty table.
    ''' </summary>
    Function GetAll256FilesfromDirectories(ByVal Path As String) As String()
        LFStatus = "Started"
        LFProgress = 0
        ' A new table is made so rows from an earlier scan are gone before the columns are added
        ' again.
        dt = New DataTable
        Call DynamicDataTable()
        LFStatus = "Running"
        LFProgress = 30
        Call TreeScan(Path)
        LFStatus = "Completed"
        LFProgress = 100
        ' Coleccion was rebuilt by the last folder scanned and covers every row gathered during
        ' the walk.
        Return Coleccion
    End Function
    Function GetLongFileNameDirfromPath(ByVal Path As String) As String()
        On Error Resume Next
        Dim strArr(1) As String
        Dim strPath As String
        Dim strFileName As String
        ' When the file does not exist, both entries are empty strings.
        If LongPathFile.Exists(Path) Then
            strPath = ""
            strFileName = ""
            strPath = GetDirNamefromFilePath(Path)
            ' The file name is whatever is left after removing the folder text from the full path.
            strFileName = Path.Replace(strPath, "")
            strArr(0) = strPath
            strArr(1) = strFileName
        Else
            strArr(0) = ""
            strArr(1) = ""
        End If
        Return strArr
    End Function

    Private Function GetDirNamefromFilePath(ByVal sPat As String) As String
        Dim dirPath() As String
        Dim i As Integer
        Dim strPath As String
        Try
            strPath = ""
            ' For "C:\dir\sub\f.txt" the parts are C:, dir, sub, f.txt; the loop stops before the
            ' last part.
            dirPath = sPat.Split("\"c)
            If Not dirPath Is Nothing And dirPath.Length > 0 Then
                If dirPath.Length = 1 Then
                    Return dirPath(0)
                End If
                For i = 0 To dirPath.Length - 2
                    If dirPath(i) <> "" Then
                        If i = 0 Then
                            ' The first part is joined with the second and the index is moved past
                            ' it, so "C:" and "dir" give "C:\dir"; the next pass adds "sub" and
                            ' the result is "C:\dir\sub\".
                            strPath = AppendBS(dirPath(0)) & dirPath(1)
                            i = i + 1
                        Else
                            strPath = AppendBS(strPath) & dirPath(i)
                        End If
                    End If
                Next
                Return AppendBS(strPath)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Function GetLongFilesfromDir(ByVal Path As String) As String()
        On Error Resume Next
        Dim strColumnNames As String()
        DynamicDataTable()
        Dim objTAble As DataTable
        Dim lngContador As Integer
        Dim filePath As String
        Dim objView As DataView
        Dim intCounter As Integer
        lngContador = 0
        For Each filePath In LongPathDirectory.EnumerateFiles(Path, "*.*")
            ' Only files whose full path is longer than 255 characters are kept.
            If filePath.Length > 255 Then
                ' A view sorted on FileName and DirectoryName lets Find check whether this file
                ' and folder pair is already in dt.
                objView = New DataView(CType(dt, DataTable))
                If objView.Count = 0 Then
                    ' IDs come from lngContador, which starts at 0 for each call, so IDs restart
                    ' at 1 in each folder and only count long files there.
                    dt.Rows.Add(lngContador + 1, filePath.Replace(AppendBS(Path), ""), Path)
                Else
                    objView.Sort = "FileName, DirectoryName"
                    If objView.Find(New Object() {filePath.Replace(AppendBS(Path), ""), Path}) = -1 Then
                        dt.Rows.Add(lngContador + 1, filePath.Replace(AppendBS(Path), ""), Path)
                    End If
                End If
                lngContador = lngContador + 1
            End If
        Next
        strColumnNames = New String() {"ID", "FileName", "DirectoryName"}    'add column names you want in answer
        ' The distinct pass includes ID, so two rows with the same name and folder but different
        ' IDs are both kept.
        objTAble = GetDistinctRecords(CType(dt, DataTable), strColumnNames)
        dt = objTAble.Copy
        ' With no rows this becomes an empty array; each entry joins DirectoryName and FileName,
        ' so "C:\a" and "x.txt" give "C:\a\x.txt".
        ReDim Coleccion(dt.Rows.Count - 1)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            For intCounter = 0 To dt.Rows.Count - 1
                Coleccion(intCounter) = AppendBS(dt.Rows(intCounter).ItemArray(2).ToString) & dt.Rows(intCounter).ItemArray(1).ToString
            Next
        End If
        Return Coleccion
    End Function

    Public Shared Function GetDistinctRecords(ByVal dt As System.Data.DataTable, ByVal Columns() As String) As DataTable
        ' ToTable with True keeps only the listed columns and drops rows that match in all of
        ' them.
        Return dt.DefaultView.ToTable(True, Columns)
    End Function
    Function GetLongFilesfromDir_Old(ByVal Path As String) As String()
        On Error Resume Next
        DynamicDataTable()
        ' TreeScan fills dt and Coleccion for the whole tree before this folder's own pass below.
        TreeScan(Path)

        Dim objTAble As DataTable
        Dim lngContador As Integer
        Dim filePath As String
        Dim intCounter As Integer
        lngContador = -1
        For Each filePath In LongPathDirectory.EnumerateFiles(Path, "*.*")
            If filePath.Length > 259 Then
            dt.Rows.Add(lngContador + 1, filePath.Replace(AppendBS(Path), ""), Path, "")
            End If
        Next
        Dim strColumnNames As String() = New String() {"ID", "FileName", "DirectoryName"}    'add column names you want in answer
        objTAble = GetDistinctRecords(CType(dt, DataTable), strColumnNames)
        dt = objTAble.Copy
        ReDim Coleccion(dt.Rows.Count - 1)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            For intCounter = 0 To dt.Rows.Count - 1
                ' Unlike GetLongFilesfromDir, entries here hold only the FileName column, without
                ' the folder.
                Coleccion(intCounter) = dt.Rows(intCounter).ItemArray(1).ToString
            Next
        End If
        Return Coleccion
    End Function

    Function MoveFilestoTemp(ByVal strSourcePath As String, ByVal strDestPath As String, ByVal strFileName As String, ByVal intFileNameLength As Long) As String
        On Error Resume Next
        ' Stored in the Shared field so FileNameCreation's recursive checks look in the
        ' destination folder.
        strFolName = strDestPath
        Dim strFile As String = ""
        If Not LongPathDirectory.Exists(strDestPath) Then
            LongPathDirectory.Create(strDestPath)
        End If
        If (AppendBS(strSourcePath) & strFileName).Length > intFileNameLength Then
            ' Assigning to extension sets the class's Extension property, so each call changes
            ' what that property returns.
            extension = IO.Path.GetExtension(AppendBS(strSourcePath) & strFileName)
            strFile = Replace(strFileName, extension, "")
            ' For a limit of 8 and "abcdefghij.txt" in "C:\s", the full path is 18 characters, the
            ' base name is cut to "abcdefgh" and the target is "abcdefgh.txt" in the destination.
            strFile = strFile.Substring(0, intFileNameLength)
            strFile = AppendBS(strDestPath) & strFile & extension
        Else
            strFile = AppendBS(strDestPath) & strFileName
        End If

        If CheckFileAlreadyExists(strFile) Then
            ' FileNameCreation returns only a name, so the destination folder is added after it;
            ' the counter is reset for the next file.
            strFile = FileNameCreation(strSourcePath, strFileName, intFileNameLength)
            intFleCNT = 0
            strFile = AppendBS(strDestPath) & strFile
            ' Copy is called with overwrite True, so a file already at the final target path is
            ' replaced.
            LongPathFile.Copy(AppendBS(strSourcePath) & strFileName, strFile, True)
        Else
            LongPathFile.Copy(AppendBS(strSourcePath) & strFileName, strFile, True)
        End If
        Return strFile
    End Function
    Private Function CheckFileAlreadyExists(ByVal strFileName As String) As Boolean
        If strFileName = "" Then
            Return False
        End If

        ' The long-path check is used because the names checked here may pass the normal path
        ' limit.
        If LongPathFile.Exists(strFileName) Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function FileNameCreation(ByVal strFolderName As String, ByVal strFileName As String, ByVal intFileNameLength As Long) As String
        Dim strFN As String
        strFN = ""
        If Not strFileName = "" Then
            ' The first check looks in the source folder; the recursive calls then check the
            ' destination held in strFolName.
            If CheckFileAlreadyExists(AppendBS(strFolderName) & strFileName) Then
                extension = IO.Path.GetExtension(strFileName)
                If strFileName.Length > intFileNameLength Then
                    strFileName = strFileName.Substring(0, intFileNameLength)
                    ' Replace removes every occurrence of the extension text, not only the one at
                    ' the end.
                    strFN = Replace(strFileName, extension, "")
                    intFleCNT = intFleCNT + 1
                    ' For "a.txt" the first retry tries "a(1).txt"; if that also exists, the next
                    ' retry builds "a(1)(2).txt" from it, as the counter keeps rising across the
                    ' recursion.
                    strFName = strFN & "(" & intFleCNT.ToString & ")" & extension
                    Call FileNameCreation(strFolName, strFName, intFileNameLength)
                Else
                    strFN = Replace(strFileName, extension, "")
                    intFleCNT = intFleCNT + 1
                    strFName = strFN & "(" & intFleCNT.ToString & ")" & extension
                    Call FileNameCreation(strFolName, strFName, intFileNameLength)
                End If
            Else
                ' A name that does not exist yet is stored in the Shared field and becomes the
                ' result of the outermost call.
                strFName = strFileName
            End If
        End If
        Return strFName
    End Function
    Private Sub DynamicDataTable()
        ' Every call adds these three columns to the table currently held in dt.
        Dim columnID As New DataColumn("ID", GetType(Integer))
        Dim columnDirectoryName As DataColumn
        Dim columnFileName As DataColumn
        columnFileName = New DataColumn("FileName", GetType(String))
        columnDirectoryName = New DataColumn("DirectoryName", GetType(String))
        dt.Columns.Add(columnID)
        dt.Columns.Add(columnFileName)
        dt.Columns.Add(columnDirectoryName)
    End Sub

    Dim strLFStatus As String = "Ready"
    Dim strLFError As String = ""
    Dim intLFProgress As Integer = 0
    Public BackupThread As Threading.Thread
    ''' <summary>
    ''' Rebuilt from dt after each folder, so during a scan it holds results found so far.
    ''' </summary>
    Public Coleccion As String()

    Property LFStatus() As String
        Get
            Return strLFStatus
        End Get
        Set(ByVal value As String)
            strLFStatus = value
        End Set
    End Property

    Property LFError() As String
        Get
            Return strLFError
        End Get
        Set(ByVal value As String)
            strLFError = value
        End Set
    End Property

    Property LFProgress() As Integer
        Get
            Return intLFProgress
        End Get
        Set(ByVal value As Integer)
            intLFProgress = value
        End Set
    End Property

    Public Function GetAll256FilesfromDir(ByVal Path As String) As String()
        Try
            ' The scan runs in LFThread; marking the thread as background lets the process exit
            ' while a scan is still running.
            BackupThread = New Threading.Thread(Sub() LFThread(Path))
            BackupThread.IsBackground = True
            LFStatus = "Started"
            BackupThread.Start()
            ' Returns at once with the array from any earlier scan, or Nothing if none has run;
            ' the new results are fetched later through GetAll256Files.
            Return Coleccion
        Catch ex As Exception
            ' Only errors while creating or starting the thread reach this block; scan errors are
            ' handled in LFThread.
            strLastErrMsg = ex.Message & " in CreateSnapShot()"
            WriteLog(strLastErrMsg)
            Return Coleccion
        End Try
    End Function

    ''' <summary>
    ''' Errors are written through WriteLog and to LFError, and LFStatus becomes "Error". The
    ''' Boolean result is discarded by the thread lambda.
    ''' </summary>
    Private Function LFThread(ByVal Path As String) As Boolean

        Try
            GetAll256FilesfromDirectories(Path)
            Return True
        Catch ex As Exception
            strLastErrMsg = ex.Message & " in LFThread()"
            WriteLog(strLastErrMsg)
            LFError = strLastErrMsg
            LFStatus = "Error"
            Return False
        End Try
    End Function

    Public Function GetAll256Files() As String()
        Try
            ' Returns whatever the scan thread has stored so far, so callers check that LFStatus
            ' is "Completed" first.
            Return Coleccion
        Catch ex As Exception
            Return Coleccion
        End Try
    End Function

End Class
