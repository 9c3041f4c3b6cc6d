''' <summary>
''' What FindAndUpdate does at logon, each case run through the built program against the SQL Server stand-in.
''' </summary>
Public Class FindAndUpdateTests

    ''' <summary>
    ''' LocalTime lies years before MasterTime, so wherever a test places a master beside a local
    ''' file, the master is the newer one.
    ''' </summary>
    Private Shared ReadOnly LocalTime As New DateTime(2020, 1, 1, 8, 0, 0)
    Private Shared ReadOnly MasterTime As New DateTime(2024, 6, 1, 9, 30, 0)
    ''' <summary>
    ''' The program runs under the same account as the tests, so this is the MSID the assertions
    ''' expect in AUTO_QUESTION rows.
    ''' </summary>
    Private Shared ReadOnly User As String = Environment.UserName

    ''' <summary>
    ''' Adds the AUTO_KNOWN row naming the folder a file belongs in and its owner. Folders are
    ''' passed with a trailing "\" because that is the form the assertions show the program
    ''' recording and matching paths in.
    ''' </summary>
    Private Shared Sub Register(logon As Logon, name As String, folder As String, owner As String)
        logon.Execute("INSERT INTO AUTO_KNOWN (NAME_EXT, FILEPATH, OWNED_BY) VALUES (@p0, @p1, @p2)", name, folder, owner)
    End Sub

    ''' <summary>
    ''' A folder given with a trailing "\" becomes a trailing "/", and the doubled "/" that results
    ''' still names the same file.
    ''' </summary>
    Private Shared Function Text(folder As String, name As String) As String
        Return File.ReadAllText(folder.Replace("\"c, "/"c) & "/" & name)
    End Function

    <Fact>
    Public Sub ScanFindsEachTypeInEverySubfolder()
        Using logon As New Logon()
            ' Four file types sit at three depths, with the last two in the same deepest folder.
            ' Each is registered under "elsewhere\", so each is found away from its registered
            ' folder. e.txt is registered as well, but it is absent from the expected rows, so the
            ' scan ignores that extension.
            Dim folders As String() = {logon.UserFiles, logon.UserFiles & "/x", logon.UserFiles & "/x/y", logon.UserFiles & "/x/y"}
            Dim names As String() = {"a.vbs", "b.mac", "c.mex", "d.xlsm"}
            For i As Integer = 0 To 3
                logon.Place(folders(i), names(i), "local", LocalTime)
                Register(logon, names(i), "elsewhere\", "NAT")
            Next
            logon.Place(logon.UserFiles, "e.txt", "local", LocalTime)
            Register(logon, "e.txt", "elsewhere\", "NAT")

            Assert.Equal(0, logon.Start())
            ' For i = 1 the expected row is the user name, then UserFiles & "/x\", then "b.mac".
            ' ORDER BY NAME_EXT keeps the rows in the same order as the names array.
            Assert.Equal(Enumerable.Range(0, 4).Select(Function(i) User & "|" & folders(i) & "\|" & names(i)),
                         logon.Query("SELECT MSID, FILEPATH, NAME_EXT FROM AUTO_QUESTION ORDER BY NAME_EXT"))
        End Using
    End Sub

    <Fact>
    Public Sub RefreshOverwritesFromTheMastersAndLogsAMissingOne()
        Using logon As New Logon()
            ' The folder mixes "/" with a trailing "\" and is registered exactly as the program
            ' records it, so all three files count as being in their registered folder and go on
            ' to the refresh.
            Dim folder As String = logon.UserFiles & "/macros\"
            For Each name As String In {"a.vbs", "b.mac", "d.xlsm"}
                logon.Place(folder, name, "local", LocalTime)
                Register(logon, name, folder, "NAT")
            Next
            ' b.mac's master sits in FindAndUpdateTest and d.xlsm's in a subfolder of
            ' FindAndUpdateTestCopies. a.vbs has no master anywhere, which is the case the
            ' error-log assertion expects.
            logon.Place(logon.Nas & "FindAndUpdateTest", "b.mac", "master", MasterTime)
            logon.Place(logon.Nas & "FindAndUpdateTestCopies/sub", "d.xlsm", "master", MasterTime)

            Assert.Equal(0, logon.Start())
            Assert.Equal("local", Text(folder, "a.vbs"))
            Assert.Equal("master", Text(folder, "b.mac"))
            Assert.Equal("master", Text(folder, "d.xlsm"))
            ' The copied file keeps the master's last-write time rather than taking the time of
            ' the copy.
            Assert.Equal(MasterTime, File.GetLastWriteTime(folder.Replace("\"c, "/"c) & "/d.xlsm"))
            Assert.Equal({folder & "|a.vbs| File Not Found on \\fileserver.example\National_Macro_Project\MasterCopies drive"},
                         logon.Query("SELECT FILEPATH, NAME_EXT, MSG FROM AUTO_ERROR_LOG"))
            ' No SessionName is set in this run, and the use record stores CITRIX as 0.
            Assert.Equal({"0"}, logon.Query("SELECT CITRIX FROM MACRO_UTILIZATION"))
        End Using
    End Sub

    <Fact>
    Public Sub CitrixSkipsMacFilesAndRefreshesTheOthers()
        Using logon As New Logon()
            Dim folder As String = logon.UserFiles & "\"
            For Each name As String In {"a.vbs", "b.mac"}
                logon.Place(folder, name, "local", LocalTime)
                Register(logon, name, folder, "NAT")
                ' Both files have newer masters in FindAndUpdateTestCopies, so only the session
                ' name can explain why b.mac is left unchanged.
                logon.Place(logon.Nas & "FindAndUpdateTestCopies", name, "master", MasterTime)
            Next

            ' Logon.Start puts this value in the SessionName environment variable. With it set,
            ' the .mac file stays local, the .vbs file is refreshed and CITRIX becomes 1.
            Assert.Equal(0, logon.Start("ica-tcp#1"))
            Assert.Equal("master", Text(folder, "a.vbs"))
            Assert.Equal("local", Text(folder, "b.mac"))
            Assert.Equal({"1"}, logon.Query("SELECT CITRIX FROM MACRO_UTILIZATION"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongFolderFileMarkedForDeletionIsDeleted()
        Using logon As New Logon()
            logon.Place(logon.UserFiles, "a.vbs", "local", LocalTime)
            Register(logon, "a.vbs", "elsewhere\", "NAT")
            ' The file is found away from its registered folder, and a question row already exists
            ' for it with MARK_DELETE = 1.
            logon.Execute("INSERT INTO AUTO_QUESTION (MSID, FILEPATH, NAME_EXT, MARK_DELETE) VALUES (@p0, 'old\', 'a.vbs', 1)", User)

            Assert.Equal(0, logon.Start())
            Assert.False(File.Exists(logon.UserFiles & "/a.vbs"))
            ' A single row is expected, so the existing question is updated rather than a second
            ' one added. It keeps FILEPATH old\, gets ANS False, and LAST_FOUND is filled in,
            ' which the query reduces to 1.
            Assert.Equal({"old\|False|1"}, logon.Query("SELECT FILEPATH, ANS, LAST_FOUND IS NOT NULL FROM AUTO_QUESTION"))
        End Using
    End Sub

    <Fact>
    Public Sub UseRecordIsStoredAtTheEnd()
        Using logon As New Logon()
            ' The lower bound allows a second of slack before the run begins.
            Dim before As DateTime = DateTime.Now.AddSeconds(-1)
            Assert.Equal(0, logon.Start())
            ' Single() requires exactly one use record. The assertions below then check before <=
            ' START_TIME <= END_TIME <= now.
            Dim row As String() = logon.Query("SELECT MACRO_NAME, ME_FILENAME, CITRIX, START_TIME, END_TIME FROM MACRO_UTILIZATION").Single().Split("|"c)
            Assert.Equal({"FindAndUpdate", "FindUpdate", "0"}, row.Take(3))
            Assert.InRange(DateTime.Parse(row(3)), before, DateTime.Parse(row(4)))
            Assert.InRange(DateTime.Parse(row(4)), before, DateTime.Now)
        End Using
    End Sub

    <Fact>
    Public Sub FailedCopyIsLoggedAndTheRunGoesOn()
        Using logon As New Logon()
            Dim folder As String = logon.UserFiles & "\"
            For Each name As String In {"b.mac", "d.xlsm"}
                logon.Place(folder, name, "local", LocalTime)
                Register(logon, name, folder, "NAT")
            Next
            ' A .mac master is found in any subfolder but copied from FindAndUpdateTest itself.
            logon.Place(logon.Nas & "FindAndUpdateTest/old", "b.mac", "master", MasterTime)
            ' d.xlsm is copied after b.mac's copy fails, and a use record is still written, so one
            ' failed copy neither stops the loop nor the run.
            logon.Place(logon.Nas & "FindAndUpdateTestCopies", "d.xlsm", "master", MasterTime)

            Assert.Equal(0, logon.Start())
            Assert.Equal("local", Text(folder, "b.mac"))
            Assert.Equal("master", Text(folder, "d.xlsm"))
            Assert.Equal({"b.mac|Error copying file from \\fileserver.example\National_Macro_Project\FindAndUpdateMaster\ drive to c:\ drive"},
                         logon.Query("SELECT NAME_EXT, MSG FROM AUTO_ERROR_LOG"))
            Assert.Single(logon.Query("SELECT * FROM MACRO_UTILIZATION"))
        End Using
    End Sub

    <Fact>
    Public Sub MasterWithTheSameTimeToTheSecondCopiesNothing()
        Using logon As New Logon()
            ' The local file is 400 ms newer than its master, so the two times are equal once cut
            ' to whole seconds (09:30:00). The expected outcome is no copy.
            logon.Place(logon.UserFiles, "a.vbs", "local", MasterTime.AddMilliseconds(400))
            Register(logon, "a.vbs", logon.UserFiles & "\", "NAT")
            logon.Place(logon.Nas & "FindAndUpdateTestCopies", "a.vbs", "master", MasterTime)

            Assert.Equal(0, logon.Start())
            Assert.Equal("local", Text(logon.UserFiles, "a.vbs"))
        End Using
    End Sub

    <Fact>
    Public Sub RegisterIsComparedRegardlessOfCase()
        Using logon As New Logon()
            logon.Place(logon.UserFiles, "a.vbs", "local", LocalTime)
            ' The registered folder is upper-cased and the owner is written "nat", yet the file is
            ' still refreshed, so the program compares both ignoring case.
            Register(logon, "a.vbs", logon.UserFiles.ToUpper() & "\", "nat")
            logon.Place(logon.Nas & "FindAndUpdateTestCopies", "a.vbs", "master", MasterTime)

            Assert.Equal(0, logon.Start())
            Assert.Equal("master", Text(logon.UserFiles, "a.vbs"))
        End Using
    End Sub

    <Fact>
    Public Sub SecondFileOfTheSameNameIsSkippedAndTheScanGoesOn()
        Using logon As New Logon()
            logon.Place(logon.UserFiles, "a.vbs", "local", LocalTime)
            ' a.vbs lies both in UserFiles and in x. Only the UserFiles copy is expected in
            ' AUTO_QUESTION, no error is logged, and b.mac and c.vbs in x/y are still found.
            logon.Place(logon.UserFiles & "/x", "a.vbs", "local", LocalTime)
            logon.Place(logon.UserFiles & "/x/y", "c.vbs", "local", LocalTime)
            logon.Place(logon.UserFiles & "/x/y", "b.mac", "local", LocalTime)
            For Each name As String In {"a.vbs", "b.mac", "c.vbs"}
                Register(logon, name, "elsewhere\", "NAT")
            Next

            Assert.Equal(0, logon.Start())
            Assert.Empty(logon.Query("SELECT MSG FROM AUTO_ERROR_LOG"))
            Assert.Equal({logon.UserFiles & "\|a.vbs", logon.UserFiles & "/x/y\|b.mac", logon.UserFiles & "/x/y\|c.vbs"},
                         logon.Query("SELECT FILEPATH, NAME_EXT FROM AUTO_QUESTION ORDER BY NAME_EXT"))
        End Using
    End Sub

    <Fact>
    Public Sub FileUnregisteredOrOwnedBySomeoneElseIsLeftAlone()
        Using logon As New Logon()
            For Each name As String In {"a.vbs", "b.vbs", "c.vbs"}
                logon.Place(logon.UserFiles, name, "local", LocalTime)
            Next
            ' a.vbs is in its registered folder but belongs to another owner, b.vbs is registered
            ' elsewhere under that owner, and c.vbs is not registered at all. Masters exist for
            ' a.vbs and c.vbs, yet nothing is copied, questioned or logged.
            Register(logon, "a.vbs", logon.UserFiles & "\", "ACCOUNTS")
            Register(logon, "b.vbs", "elsewhere\", "ACCOUNTS")
            logon.Place(logon.Nas & "FindAndUpdateTestCopies", "a.vbs", "master", MasterTime)
            logon.Place(logon.Nas & "FindAndUpdateTestCopies", "c.vbs", "master", MasterTime)

            Assert.Equal(0, logon.Start())
            Assert.Equal("local", Text(logon.UserFiles, "a.vbs"))
            Assert.Equal("local", Text(logon.UserFiles, "c.vbs"))
            Assert.Empty(logon.Query("SELECT NAME_EXT FROM AUTO_QUESTION UNION ALL SELECT NAME_EXT FROM AUTO_ERROR_LOG"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongFolderFileNotMarkedForDeletionIsLeft()
        Using logon As New Logon()
            logon.Place(logon.UserFiles, "a.vbs", "local", LocalTime)
            Register(logon, "a.vbs", "elsewhere\", "NAT")
            ' MARK_DELETE is 0 here and NULL for b.vbs, and both files must survive.
            logon.Execute("INSERT INTO AUTO_QUESTION (MSID, FILEPATH, NAME_EXT, MARK_DELETE) VALUES (@p0, 'old\', 'a.vbs', 0)", User)
            ' A null mark counts as not marked.
            logon.Place(logon.UserFiles, "b.vbs", "local", LocalTime)
            Register(logon, "b.vbs", "elsewhere\", "NAT")
            logon.Execute("INSERT INTO AUTO_QUESTION (MSID, FILEPATH, NAME_EXT, MARK_DELETE) VALUES (@p0, 'old\', 'b.vbs', NULL)", User)

            Assert.Equal(0, logon.Start())
            Assert.True(File.Exists(logon.UserFiles & "/a.vbs"))
            Assert.True(File.Exists(logon.UserFiles & "/b.vbs"))
            ' Query turns a null column into an empty string between the bars, so both rows are
            ' left with ANS and LAST_FOUND still null.
            Assert.Equal({"old\||", "old\||"}, logon.Query("SELECT FILEPATH, ANS, LAST_FOUND FROM AUTO_QUESTION"))
            Assert.Single(logon.Query("SELECT * FROM MACRO_UTILIZATION"))
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseFailureAbortsTheRunWithExitCode1()
        Using logon As New Logon()
            logon.Place(logon.UserFiles, "a.vbs", "local", LocalTime)
            Register(logon, "a.vbs", "elsewhere\", "NAT")
            logon.Execute("DROP TABLE AUTO_QUESTION")

            Assert.Equal(1, logon.Start())
            Assert.StartsWith(logon.UserFiles & "\|a.vbs|Error occured: Database Error: SQLite Error 1: 'no such table: AUTO_QUESTION'.",
                         logon.Query("SELECT FILEPATH, NAME_EXT, MSG FROM AUTO_ERROR_LOG").Single())
            ' Exit code 1 comes with no use record, so this failure ends the run before the record
            ' is stored.
            Assert.Empty(logon.Query("SELECT * FROM MACRO_UTILIZATION"))
        End Using
    End Sub

End Class
