' Keeps the user's automation files (.vbs, .mac, .mex and .xlsm) in step with master copies under
' a network folder, and records files found away from their expected folder. Main first scans the
' UserFilesFolder tree into three collections keyed by bare file name: a folder table, a
' last-write-time table and an ordered name list. ProcessFile then walks that list and checks each
' name against database records: is it known, is it owned by "NAT", and is it in its recorded
' folder? Known files in place are overwritten from the master folder when their times differ;
' misplaced ones are logged, deleted when marked, or added to a question table. Every database
' call goes through ExecuteCMD, and one usage record is written after the loop.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading.Thread


Module FindAndUpdate

#Region "User32"
    ''' <summary>
    ''' Win32 call that moves the cursor to screen coordinates x, y and returns False if it fails.
    ''' </summary>
    Public Declare Function SetCursorPos Lib "User32.dll" (ByVal x As Integer, ByVal y As Integer) As Boolean

    ''' <summary>
    ''' Win32 call that synthesizes mouse movement, button or wheel input as selected by the flag
    ''' bits in dwFlags.
    ''' </summary>
    Public Declare Sub mouse_event Lib "User32.dll" (ByVal dwFlags As UInteger, ByVal dx As UInteger, ByVal dy As UInteger, ByVal dwData As UInteger, ByVal dwExtraInfo As Integer)

    Public Const MOUSEEVENTF_ABSOLUTE As UInteger = &HE8000UI
    Public Const MOUSEEVENTF_LEFTDOWN As UInteger = &HE0002UI
    Public Const MOUSEEVENTF_LEFTUP As UInteger = &HE0004UI
    Public Const MOUSEEVENTF_HWHEEL As UInteger = &HE1000UI
    Public Const MOUSEEVENTF_MIDDLEDOWN As UInteger = &HE0020UI
    Public Const MOUSEEVENTF_MIDDLEUP As UInteger = &HE0040UI
    Public Const MOUSEEVENTF_MOVE As UInteger = &HE0001UI
    Public Const MOUSEEVENTF_RIGHTDOWN As UInteger = &HE0008UI
    Public Const MOUSEEVENTF_RIGHTUP As UInteger = &HE0010UI
    Public Const MOUSEEVENTF_WHEEL As UInteger = &HE0800UI
    Public Const MOUSEEVENTF_XDOWN As UInteger = &HE0080UI
    Public Const MOUSEEVENTF_XUP As UInteger = &HE0100UI
#End Region


    ''' <summary>
    ''' All four scans must finish before ProcessFile runs, because it reads only what they stored.
    ''' A scan that fails part way logs its error and keeps what it already added, and processing
    ''' still goes ahead on that partial set.
    ''' </summary>
    Sub Main()

        'Main started.
        Dim start_time As System.DateTime = System.DateTime.Now

        Dim drive_name As String = Nothing
        Dim file_ext As String = Nothing

        ' Folder of each found file, ending in a backslash, keyed by bare file name.
        Dim fpathHash As New Hashtable
        ' Last write time of each found file, under the same keys as fpathHash.
        Dim mDateHash As New Hashtable

        ' Names in the order they were found; ProcessFile walks this list, so files are handled in
        ' scan order.
        Dim listOfAllFilesFound As New List(Of String)

        ' Both branches scan the same folder; drive_name only feeds the error text logged by
        ' FindAutomationfiles.
        If CheckIfACitrixUser() Then 'If the user is a citrix user then drive name should be "D" otherwise "C".

            drive_name = "D:\"
            ' Each call appends to the same three collections, so the list ends up grouped by
            ' pattern in the order vbs, mac, mex, xlsm.
            file_ext = "*.vbs"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)
            file_ext = "*.mac"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)
            file_ext = "*.mex"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)
            file_ext = "*.xlsm"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)

            ' A -1 means an exception stopped the per-file loop; the process then ends with exit
            ' code 1 instead of returning normally.
            If (ProcessFile(listOfAllFilesFound, fpathHash, mDateHash, start_time) = -1) Then
                Environment.Exit(1)
            Else
            End If
        Else
            drive_name = "C:\"
            file_ext = "*.vbs"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)
            file_ext = "*.mac"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)
            file_ext = "*.mex"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)
            file_ext = "*.xlsm"
            FindAutomationfiles(drive_name, file_ext, fpathHash, mDateHash, listOfAllFilesFound)

            If (ProcessFile(listOfAllFilesFound, fpathHash, mDateHash, start_time) = -1) Then
                Environment.Exit(1)
            Else
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 after writing the usage record. It returns -1 when an exception escapes the loop,
    ''' for example a database error rethrown by ExecuteCMD; the remaining files are then skipped
    ''' and no usage record is written.
    ''' </summary>
    Private Function ProcessFile(ByVal listOfAllFilesFound As List(Of String), ByVal fpathHash As Hashtable, ByVal mdateHash As Hashtable, ByVal sTime As Date) As Integer

        'Private variables.
        Dim UserName As String = Nothing
        Dim drivePath As String = Nothing
        Dim fext As String = Nothing
        Dim nameExt As String = Nothing
        Dim master_mdate As String = Nothing
        Dim actual_mdate As String = Nothing
        Dim masterPath As String = Nothing
        ' Set to 1 or 0 only when a file reaches the in-place branch, so it holds the value from
        ' the last such file and stays 0 if none did.
        Dim citrix As Integer = 0
        Dim endT As Date 'Used for footprinting

#Region "Compare_and_Update_Automation"

        Try
            For Each foundFile As String In listOfAllFilesFound

                UserName = Environment.UserName
                drivePath = CStr(fpathHash(foundFile))
                nameExt = foundFile
                ' CStr turns the stored Date into text in the current culture's general format,
                ' which has no fractions of a second; the Date.Compare calls below turn this text
                ' back into a Date.
                actual_mdate = CStr(mdateHash(foundFile))

                ' The extension includes the leading dot, so "Report.mac" gives ".mac"; the Equals
                ' checks below are case-sensitive, so ".MAC" takes the non-macro path.
                fext = System.IO.Path.GetExtension(foundFile)
                'Does the file have the correct extension?

                If CheckIfFoundInWhiteList(nameExt) Then
                    ' The whitelist check must come first, because this check and the path check
                    ' read Rows(0) of the same lookup and would throw on an empty table, failing
                    ' the whole run. Each of the three checks queries the database again for the
                    ' same name.
                    If CheckIfOwnedByNAT(nameExt) Then
                        ' A mismatch between the found folder and the recorded FILEPATH sends the
                        ' file to the question-table branch below.
                        If CheckIfFilePathIsCorrect(drivePath, nameExt) Then
                            'Update file from uncontrolled drive but (only-Non-Citrix type users)
                            If (CheckIfACitrixUser()) Then
                                citrix = 1
                                'File(s) needs to be updated from the NAT path(D:\MasterCopies) only.
                                'update the file path with NAT file path only if the file extension is not ".mac"
                                'if it's a macro then update from master.
                                If fext.Equals(".mac") Then
                                    ' Macro files in an ICA session get no lookup, no copy and no
                                    ' error row.
                                    Continue For
                                    'File(s) is/are on Citrix environment so should always be updated from the NAT path
                                    'copy the file with same name irrespective of extension
                                End If
                                ' The search is recursive and by exact name; if the name exists in
                                ' several subfolders, the match in the last folder searched is
                                ' used.
                                masterPath = FindFilesInNASDrive(nameExt, My.Settings.NASFolder + "FindAndUpdateTestCopies\")
                                'Check if the file is on the NAT path. If not insert that information on an error table.
                                If (masterPath Is Nothing) Then
                                    SaveErrorMessageToDB(UserName, drivePath, nameExt, " File Not Found on \\fileserver.example\national_macro_project\FindAndUpdateTestCopies\")
                                    Continue For
                                End If

                                master_mdate = CStr(File.GetLastWriteTime(masterPath))

                                ' Any difference, older or newer, leads to a copy, so a local file
                                ' edited after the master is still overwritten. Example: local
                                ' 10:15:30.2 and master 10:15:30.9 both become text ending at
                                ' 10:15:30 and count as equal, while 10:15:30 against 10:16:05
                                ' differ and the master is copied.
                                If Date.Compare(actual_mdate, master_mdate) = 0 Then
                                    'File modified date from Non-Uncontrolled matches
                                    'If the modified date from Non-Uncontrolled drive matches don't update

                                    Continue For

                                Else
                                    'Dates don`t match update the file that is on
                                    Try
                                        ' With overwrite on, the copy replaces the local file in
                                        ' the folder it was found in; a failure is logged and the
                                        ' loop moves on to the next file.
                                        My.Computer.FileSystem.CopyFile(masterPath, drivePath + foundFile, True)
                                    Catch ex As Exception
                                        SaveErrorMessageToDB(UserName, drivePath, nameExt, "Error while copying file from \\fileserver.example\national_macro_project\FindAndUpdateMasterCopies\ to" + drivePath + foundFile + ex.Message)
                                    End Try
                                End If

                            Else
                                'File needs to be updated only from the Non-Uncontrolled path drive
                                citrix = 0
                                ' Outside an ICA session, macros come from the FindAndUpdateTest
                                ' folder and every other extension comes from
                                ' FindAndUpdateTestCopies.
                                If fext.Equals(".mac") Then

                                    masterPath = FindFilesInNASDrive(nameExt, My.Settings.NASFolder + "FindAndUpdateTest\")

                                    If (masterPath Is Nothing) Then
                                        SaveErrorMessageToDB(UserName, drivePath, nameExt, " File Not Found on \\fileserver.example\national_macro_project\FindAndUpdateMaster\ drive")
                                        Continue For
                                    End If

                                    master_mdate = CStr(File.GetLastWriteTime(masterPath))

                                    If Date.Compare(actual_mdate, master_mdate) = 0 Then
                                        'File modified date from Non-Uncontrolled matches
                                        'If the modified date from Non-Uncontrolled drive matches don't update

                                        Continue For

                                    Else
                                        'Dates don`t match update the file that is on D`
                                        Try
                                            My.Computer.FileSystem.CopyFile(My.Settings.NASFolder + "FindAndUpdateTest\" + foundFile, drivePath + foundFile, True)
                                        Catch ex As Exception
                                            SaveErrorMessageToDB(UserName, drivePath, nameExt, "Error copying file from \\fileserver.example\National_Macro_Project\FindAndUpdateMaster\ drive to c:\ drive")
                                            'Insert error inside the DB as well
                                            Continue For
                                        End Try
                                    End If

                                Else
                                    'File needs to be updated only from the Non-Uncontrolled path drive
                                    masterPath = FindFilesInNASDrive(nameExt, My.Settings.NASFolder + "FindAndUpdateTestCopies\")

                                    If (masterPath Is Nothing) Then
                                        SaveErrorMessageToDB(UserName, drivePath, nameExt, " File Not Found on \\fileserver.example\National_Macro_Project\MasterCopies drive")
                                        Continue For
                                    End If

                                    master_mdate = CStr(File.GetLastWriteTime(masterPath))

                                    ' Same text-based comparison as in the ICA branch, so times
                                    ' within the same second count as equal and leave the file
                                    ' alone.
                                    If Date.Compare(actual_mdate, master_mdate) = 0 Then
                                        'File modified date from Non-Uncontrolled matches
                                        'If the modified date from Non-Uncontrolled drive matches don't update

                                        Continue For

                                    Else
                                        'Dates don`t match update the file that is on D`
                                        Try
                                            My.Computer.FileSystem.CopyFile(masterPath, drivePath + foundFile, True)
                                        Catch ex As Exception
                                            SaveErrorMessageToDB(UserName, drivePath, nameExt, "Error copying file from \\fileserver.example\National_Macro_Project\MasterCopies\ drive to c:\ drive")
                                            Continue For
                                        End Try
                                    End If
                                End If

                            End If

                            'Wrong location or Unknown location
                            'Check what type of user we have 

                        Else 'Wrong location

                            ' This branch handles a known file whose recorded folder differs from
                            ' where it was found. A question-table row for this name and user
                            ' decides between acting on it and adding a new row.
                            If CheckIfInBlackList(nameExt, UserName) Then
                                'Update the table with the last known location
                                If CheckifMarkedAsDeleted(nameExt, UserName) Then
                                    Try
                                        ' The target is the misplaced copy in the folder where the
                                        ' scan found it; if it is already gone, nothing is deleted
                                        ' and the code below still records the outcome.
                                        If (File.Exists(drivePath + nameExt)) Then
                                            File.Delete(drivePath + nameExt)
                                        End If

                                    Catch ex As Exception
                                        SaveErrorMessageToDB(UserName, drivePath, nameExt, "File does not exist on C:(for non-Citrix user) / D:(for citrix user) drive")
                                        ' The Boolean reaches a String parameter, so "True" is
                                        ' sent here and "False" on the success path below.
                                        UpdateAutoBlackLastFound(nameExt, UserName, True)
                                        Continue For
                                    End Try

                                    'File does not exist
                                    UpdateAutoBlackLastFound(nameExt, UserName, False)
                                Else
                                    ' A file that is listed but not marked for deletion is left in
                                    ' place and nothing is recorded.
                                    Continue For
                                End If

                            Else
                                'Does not belong inside the table so insert it on the table and abort the update
                                InsertToAutoBlack(UserName, drivePath, nameExt)
                            End If
                        End If
                    Else

                    End If
                End If
            Next
            ' This runs only when the loop finished; the usage record gets the citrix value of the
            ' last in-place file, or 0, including when no files were found.
            endT = System.DateTime.Now
            FreeFormTrackingScript("FindAndUpdate", sTime, endT, "FindUpdate", citrix)
            Return 0
        Catch ex As Exception

            ' The name and folder logged are those of the file being handled when the exception
            ' rose, or of the last file handled if the usage record itself failed.
            SaveErrorMessageToDB(UserName, drivePath, nameExt, "Error occured: " & ex.Message)
            Return -1
        End Try

#End Region

    End Function


    ''' <summary>
    '''  Returns true if the user is a Citrix user
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>This function does not take any parameters</remarks>
    Private Function CheckIfACitrixUser() As Boolean
        ' A missing value, or one shorter than three characters, counts as not an ICA session.
        ' Example: "ica-tcp#7" upper-cases to "ICA-TCP#7", whose first three letters "ICA" give
        ' True; "Console" gives "CON" and False.
        Dim sessionName As String = System.Environment.GetEnvironmentVariable("SessionName")
        If sessionName Is Nothing OrElse sessionName.Length < 3 Then
            Return False
        End If
        Dim citrix As String = sessionName.ToUpper().Substring(0, 3)

        If (citrix = "ICA") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only the first row of the known-file lookup is read. OWNED_BY is matched against "NAT"
    ''' without regard to case, and a null counts as not owned. The ToUpper call is late-bound on an
    ''' Object, and an empty table throws, which is why the whitelist check runs first.
    ''' </summary>
    Private Function CheckIfOwnedByNAT(ByVal nameExt As String) As Boolean
        Dim tblOwnership As DataTable = GetAuto_KnownRecord(nameExt)

        If tblOwnership.Rows(0).Item("OWNED_BY") Is DBNull.Value Then
            Return False
        Else
            If tblOwnership.Rows(0).Item("OWNED_BY").toUpper().Equals("NAT") = True Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' returns true if file location is correct
    ''' </summary>
    ''' <param name="filePath"></param>
    ''' <param name="fname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckIfFilePathIsCorrect(ByVal filePath As String, ByVal fname As String) As Boolean

        Dim tblOwnership As DataTable = GetAuto_KnownRecord(fname)
        Dim originalFilepath As String = tblOwnership.Rows(0).Item("FILEPATH").ToString.ToUpper

        Try
            If originalFilepath.Equals(filePath.ToUpper) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Called only after CheckIfInBlackList found a row, so Rows(0) exists, though the table is
    ''' fetched again. A null or 0 MARK_DELETE means no and True means yes; any other value falls
    ''' through the If, and the function returns its default, False.
    ''' </summary>
    Private Function CheckifMarkedAsDeleted(ByVal nameExt As String, ByVal msid As String) As Boolean
        Dim tblAutoBlackRec As DataTable = GetAUTO_QUESTIONRecord(nameExt, msid)

        If (tblAutoBlackRec.Rows(0).Item("MARK_DELETE") Is DBNull.Value) OrElse (tblAutoBlackRec.Rows(0).Item("MARK_DELETE") = 0) Then
            Return False
        ElseIf tblAutoBlackRec.Rows(0).Item("MARK_DELETE") = True Then
            Return True
        Else
            'Unknown Row
        End If

    End Function

    ''' <summary>
    ''' Any row for this name and user counts as listed.
    ''' </summary>
    Private Function CheckIfInBlackList(ByVal nameExt As String, ByVal msid As String) As Boolean

        Dim tblAutoBlackRec As DataTable = GetAUTO_QUESTIONRecord(nameExt, msid)
        If (tblAutoBlackRec.Rows.Count = 0) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' A depth-first walk with an explicit stack: each folder's files are recorded before its
    ''' subfolders are pushed, and the last subfolder pushed is searched next, which decides which
    ''' duplicate name is kept. Any exception, such as an unreadable subfolder, ends the whole walk
    ''' with -1 after logging, and entries already added stay in the collections.
    ''' </summary>
    Private Function FindAutomationfiles(ByVal driveName As String, ByVal ext As String, ByRef fpathHash As Hashtable, ByRef mDateHash As Hashtable, ByRef listOfAllFilesFound As List(Of String)) As Integer
        Dim stack As New Stack(Of String)
        Dim files As String()
        Dim foundFile As String
        Dim file_folder As String = Nothing
        Dim file_name As String = Nothing


        Try
            ' The search always starts at the UserFilesFolder setting, whatever driveName holds. driveName
            ' only appears in the error text.
            stack.Push(My.Settings.UserFilesFolder)

            Do Until stack.Count = 0
                Dim searchDirectory As String = stack.Pop()
                files = System.IO.Directory.GetFiles(searchDirectory, ext)
                For Each foundFile In files
                    file_folder = System.IO.Path.GetDirectoryName(foundFile)
                    file_name = System.IO.Path.GetFileName(foundFile)
                    ' Keys are bare file names, not full paths. A second file with the same name
                    ' anywhere under the tree is skipped, and the first one found is kept.
                    If fpathHash.ContainsKey(file_name) Then Continue For
                    ' The trailing backslash lets ProcessFile build paths by plain concatenation
                    ' and compare folders with the stored FILEPATH. Skipping names already present
                    ' also keeps Hashtable.Add from throwing on a duplicate key.
                    fpathHash.Add(file_name, file_folder + "\")
                    ' Stored as a Date; ProcessFile converts it to text before comparing.
                    mDateHash.Add(file_name, File.GetLastWriteTime(foundFile))
                    listOfAllFilesFound.Add(file_name)
                Next foundFile
                For Each subdirectory As String In System.IO.Directory.GetDirectories(searchDirectory)
                    stack.Push(subdirectory)
                Next
            Loop
        Catch ex As Exception
            ' The folder and name parameters receive the Integer 1, which is sent as the text "1".
            SaveErrorMessageToDB(Environment.UserName(), 1, 1, "Error while finding automation files on " + driveName)
            Return -1
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' A name is whitelisted when the known-file lookup returns at least one row.
    ''' </summary>
    Private Function CheckIfFoundInWhiteList(ByVal nameExt As String) As Boolean
        Dim tblWhitelist As DataTable = GetAuto_KnownRecord(nameExt)

        If (tblWhitelist.Rows.Count > 0) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Searches folderPath and all its subfolders for a file with exactly this name, ignoring case,
    ''' and returns its full path or Nothing. The name itself serves as the search pattern, and the
    ''' equality test drops anything else the pattern matches. filePath is overwritten on each
    ''' match, so with several copies the one in the last folder searched is returned.
    ''' </summary>
    Private Function FindFilesInNASDrive(ByVal nameExt As String, ByVal folderPath As String) As String

        Dim files As String()
        Dim filePath As String = Nothing
        Dim fileName As String = Nothing
        Dim stack As New Stack(Of String)
        stack.Push(folderPath)
        Do Until stack.Count = 0
            Dim searchDirectory As String = stack.Pop()
            ' Errors are swallowed folder by folder. A folder that cannot be read is skipped
            ' together with its subfolders, because they are pushed only after GetFiles succeeds,
            ' and the search carries on.
            Try
                files = Directory.GetFiles(searchDirectory, nameExt)
                For Each foundPath As String In files
                    fileName = System.IO.Path.GetFileName(foundPath)

                    If fileName.ToUpper().Equals(nameExt.ToUpper()) = True Then
                        filePath = foundPath
                    End If
                Next foundPath

                For Each sbdir As String In Directory.GetDirectories(searchDirectory)
                    stack.Push(sbdir)
                Next
            Catch ex As Exception
            End Try
        Loop

        Return filePath
    End Function

#Region "Database Methods"

    ''' <summary>
    ''' Known-file lookup by name; callers read OWNED_BY and FILEPATH from the first row.
    ''' </summary>
    Private Function GetAuto_KnownRecord(ByVal nameExt As String) As DataTable
        Dim CMD As New SqlClient.SqlCommand("GetAUTO_KNOWNRecords")
        CMD.Parameters.Add("@fileName", SqlDbType.NVarChar).Value = nameExt

        Return ExecuteCMD(CMD)
    End Function

    ''' <summary>
    ''' Question-table lookup for one name and one user; ProcessFile passes Environment.UserName as
    ''' msid.
    ''' </summary>
    Private Function GetAUTO_QUESTIONRecord(ByVal nameExt As String, ByVal msid As String) As DataTable
        Dim CMD As New SqlClient.SqlCommand("GetAUTO_QUESTIONRecords")
        CMD.Parameters.Add("@nameExt", SqlDbType.NVarChar).Value = nameExt
        CMD.Parameters.Add("@msid", System.Data.SqlDbType.NVarChar).Value = msid
        Return ExecuteCMD(CMD)
    End Function

    ''' <summary>
    ''' Adds a question-table row for a known file found outside its recorded folder, with the user
    ''' and the folder where it was found.
    ''' </summary>
    Private Sub InsertToAutoBlack(ByVal msid As String, ByVal filepath As String, ByVal nameExt As String)
        Dim CMD As New SqlClient.SqlCommand("Save_To_AUTO_QUESTION")

        CMD.Parameters.Add("@msid", SqlDbType.NVarChar).Value = msid
        CMD.Parameters.Add("@filepath", SqlDbType.NVarChar).Value = filepath
        CMD.Parameters.Add("@nameExt", SqlDbType.NVarChar).Value = nameExt

        ExecuteCMD(CMD)
    End Sub
    ''' <summary>
    ''' ProcessFile passes True or False here, and they arrive as the text "True" or "False".
    ''' </summary>
    Private Sub UpdateAutoBlackLastFound(ByVal nameExt As String, ByVal msid As String, ByVal ans As String)
        Dim CMD As New SqlClient.SqlCommand("UpdateAUTO_QUESTIONLastFound")

        CMD.Parameters.Add("@nameext", SqlDbType.NVarChar).Value = nameExt
        CMD.Parameters.Add("@msid", SqlDbType.NVarChar).Value = msid
        CMD.Parameters.Add("@ans", SqlDbType.NVarChar).Value = ans

        ExecuteCMD(CMD)
    End Sub

    ''' <summary>
    ''' This method saves error messages to the AUTO_ERROR_LOG table
    ''' </summary>
    ''' <param name="msid"></param>
    ''' <param name="filepath"></param>
    ''' <param name="nameExt"></param>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Private Sub SaveErrorMessageToDB(ByVal msid As String, ByVal filepath As String, ByVal nameExt As String, ByVal msg As String)
        ' Like every other call here, this goes through ExecuteCMD, so when the database cannot be
        ' reached the logging call throws instead of recording.
        Dim CMD As New SqlClient.SqlCommand("Save_To_AUTO_ERROR_LOG")

        CMD.Parameters.Add("@msid", SqlDbType.NVarChar).Value = msid
        CMD.Parameters.Add("@filepath", SqlDbType.NVarChar).Value = filepath
        CMD.Parameters.Add("@nameExt", SqlDbType.NVarChar).Value = nameExt
        CMD.Parameters.Add("@msg", SqlDbType.NVarChar).Value = msg

        ExecuteCMD(CMD)
    End Sub

#Region "FreeFormTracking"
    ''' <summary>
    ''' Writes one usage row per run; the Integer 1 or 0 from ProcessFile arrives as Boolean and
    ''' goes into the Bit parameter as True or False.
    ''' </summary>
    Private Sub FreeFormTrackingScript(ByVal macroName As String, ByVal sTime As Date, ByVal etime As Date, ByVal nameExt As String, ByVal citrix As Boolean)

        Dim CMD As New SqlClient.SqlCommand("MacroUtilizationSP")

        CMD.Parameters.Add("@MacroName", SqlDbType.NVarChar).Value = macroName
        CMD.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = sTime
        CMD.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = etime
        CMD.Parameters.Add("@ME_FileName", SqlDbType.NVarChar).Value = nameExt
        CMD.Parameters.Add("@Citrix", SqlDbType.Bit).Value = citrix

        ExecuteCMD(CMD)
    End Sub
#End Region

#End Region

    Public Function ExecuteCMD(ByRef CMD As SqlCommand) As DataTable
        Dim cs As String = My.Settings.NMTConnectionString
        Dim dt As New DataTable
        Try
            Dim cn As New SqlClient.SqlConnection(cs)
            CMD.Connection = cn
            ' Text with no space is taken as a stored procedure name, so every command built in
            ' this module, each a bare procedure name, runs as a stored procedure.
            If CMD.CommandText.Contains(" ") Then
                CMD.CommandType = CommandType.Text
            Else
                CMD.CommandType = Data.CommandType.StoredProcedure
            End If
            Dim da As New SqlClient.SqlDataAdapter(CMD)
            ' CommandTimeout is counted in seconds, so a call may run for over 80 minutes before
            ' timing out.
            da.SelectCommand.CommandTimeout = 5000
            ' Only free SQL text without SELECT goes through ExecuteNonQuery. Stored procedures,
            ' including the Save_ and Update ones, go through Fill, which opens and closes the
            ' connection itself and returns an empty table when no rows come back.
            If CMD.CommandText.Contains("SELECT") = False And CMD.CommandType = CommandType.Text Then
                CMD.Connection.Open()
                CMD.ExecuteNonQuery()
            Else
                da.Fill(dt)
                cn.Close()
            End If
        Catch ex As Exception
            ' Every failure is rethrown as a plain Exception holding only the prefixed message, so
            ' callers cannot tell SQL errors from others by their type.
            Throw New Exception("Database Error: " & ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Looks up GetBlackListRecords by file name and returns whatever table ExecuteCMD fills.
    ''' </summary>
    Private Function Get_BlackList_Details(ByVal fname As String) As DataTable
        Dim CMD As New SqlClient.SqlCommand("GetBlackListRecords")
        CMD.Parameters.Add("@nameExt", SqlDbType.NVarChar).Value = fname
        Return ExecuteCMD(CMD)
    End Function
End Module
