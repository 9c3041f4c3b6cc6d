''' <summary>
''' One logon in a folder of its own: the SQL Server stand-in on a fresh database, the user's files,
''' the file server's folders, and the built FindAndUpdate.exe run under Mono as a user runs it.
''' </summary>
Public Class Logon
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../"))
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("FindAndUpdate").FullName
    Private ReadOnly Database As String = "Data Source=" & Folder & "/NMT.db;Pooling=False"
    Private ReadOnly Server As Process
    Private ReadOnly Port As String

    ''' <summary>The user-files folder, as the program records it, without the trailing "\".</summary>
    Public ReadOnly UserFiles As String = Folder & "/NATUserFiles"
    ''' <summary>The file server's root, with its trailing "/".</summary>
    Public ReadOnly Nas As String = Folder & "/national_macro_project/"

    Public Sub New()
        Directory.CreateDirectory(UserFiles)
        Directory.CreateDirectory(Nas & "FindAndUpdateTest")
        Directory.CreateDirectory(Nas & "FindAndUpdateTestCopies")
        Dim info As New ProcessStartInfo("dotnet", {Root & "stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll", "0", Folder & "/NMT.db"})
        info.RedirectStandardOutput = True
        Server = Process.Start(info)
        Port = Server.StandardOutput.ReadLine().Split(":"c)(1)
    End Sub

    ''' <summary>Writes a file into a folder ("\" read as "/") and gives it a last-write time.</summary>
    Public Sub Place(folder As String, name As String, text As String, time As DateTime)
        Dim file As String = folder.Replace("\"c, "/"c) & "/" & name
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        IO.File.SetLastWriteTime(file, time)
    End Sub

    ''' <summary>Runs SQL against the stand-in's database, values bound as @p0, @p1, ...</summary>
    Public Sub Execute(sql As String, ParamArray values As Object())
        Using connection As New SqliteConnection(Database), command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Each row of a query, its columns joined by "|".</summary>
    Public Function Query(sql As String) As List(Of String)
        Dim rows As New List(Of String)
        Using connection As New SqliteConnection(Database), command As SqliteCommand = connection.CreateCommand()
            command.CommandText = sql
            connection.Open()
            Using reader As SqliteDataReader = command.ExecuteReader()
                Do While reader.Read()
                    rows.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetValue(i))))
                Loop
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>Runs FindAndUpdate.exe with settings that point at this logon; gives its exit code.</summary>
    Public Function Start(Optional sessionName As String = Nothing) As Integer
        Dim config As String = IO.File.ReadAllText(Root & "src/App.config") _
            .Replace("sqlhost.example;", "127.0.0.1," & Port & ";") _
            .Replace("Integrated Security=SSPI", "User ID=nmt;Password=nmt") _
            .Replace("C:\NATUserFiles\", UserFiles & "/") _
            .Replace("\\fileserver.example\national_macro_project\", Nas)
        IO.File.Copy(Root & "src/bin/Debug/net48/FindAndUpdate.exe", Folder & "/FindAndUpdate.exe", True)
        IO.File.WriteAllText(Folder & "/FindAndUpdate.exe.config", config)
        Dim info As New ProcessStartInfo("mono", Folder & "/FindAndUpdate.exe")
        info.Environment("MONO_IOMAP") = "all"
        info.Environment("SessionName") = sessionName
        Using program As Process = Process.Start(info)
            program.WaitForExit()
            Return program.ExitCode
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

End Class
