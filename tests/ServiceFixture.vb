Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Joins the service to its two stand-ins, as the README's start command does: the database
''' stand-in runs on a free port with a database file of its own, and the script-host stand-in is
''' first on PATH (and at /WScript.exe for debug mode). Each test gets empty folders under Root and
''' its own settings file next to the service.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.GetTempPath() & "SuperULISATests-" & Process.GetCurrentProcess().Id & "/"
    Public ReadOnly ServicePath As String = Path.GetDirectoryName(GetType(SuperULISA).Assembly.Location) & "/"
    Public ReadOnly Database As String = Root & "SuperULISA.db"
    ReadOnly Folders() As String = {"Incoming", "ToLink", "FromLink", "ToLIS", "ToTPID", "FromTPID"}
    ReadOnly Port As Integer
    ReadOnly Server As Process
    Dim Running As SuperULISA

    Public Sub New()
        Directory.CreateDirectory(Root & "bin")
        For Each strTarget As String In {Root & "bin/\WScript.exe ", Root & "bin/WScript.exe ", "/WScript.exe "}
            ' install, not File.Copy: under MONO_IOMAP a backslash in a managed path becomes a slash.
            Process.Start("install", "-m 755 '" & ServicePath & "WScript.exe' '" & strTarget & "'").WaitForExit()
        Next
        Environment.SetEnvironmentVariable("PATH", Root & "bin:" & Environment.GetEnvironmentVariable("PATH"))
        Environment.CurrentDirectory = Root

        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Server = New Process()
        Server.StartInfo = New ProcessStartInfo("mono", """" & ServicePath & "SqlServer.exe"" " & Port & " """ & Database & """")
        Server.StartInfo.UseShellExecute = False
        Server.StartInfo.RedirectStandardOutput = True
        Server.Start()
        Server.BeginOutputReadLine()
        Assert.True(WaitFor(Function() CanConnect()), "the database stand-in did not start")
        Sql("UPDATE Control SET ControlLISImportFromDirectory = @Root || 'ToTPID/', ControlLISExportToDirectory = @Root || 'FromTPID/', " &
            "ControlDLImportFromDirectory = @Root || 'FromLink/', ControlDLExportToDirectory = @Root || 'ToLink/'", "@Root", Root)
    End Sub

    Function CanConnect() As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stops the service of an earlier test, empties the folders and logs, and writes the settings
    ''' file: the plain settings of the README, with the folders under Root and the given
    ''' "name=value" changes.
    ''' </summary>
    Public Sub Configure(ParamArray settings() As String)
        [Stop]()
        For Each strFolder As String In Folders
            If Directory.Exists(Root & strFolder) Then Directory.Delete(Root & strFolder, True)
            Directory.CreateDirectory(Root & strFolder)
        Next
        For Each strFile As String In {Root & "WScript.log", ServicePath & "SuperULISADebug.log", ServicePath & "SuperULISAError.log"}
            File.Delete(strFile)
        Next
        ' The start moves the logs into Logs/ under names that differ only by the second.
        If Directory.Exists(ServicePath & "Logs") Then Directory.Delete(ServicePath & "Logs", True)
        ' A new process of the service starts without these; the tests share one process.
        strToTPIDPath = Nothing
        strFromTPIDPath = Nothing
        Dim values As New Dictionary(Of String, String) From {
            {"server", "127.0.0.1," & Port}, {"scriptfilename", "SuperULISA.vbs"}, {"parsefileextension", "xml"},
            {"incomingpath", Root & "Incoming/"}, {"preprocess", "0"}, {"getdata", "0"}, {"getdatainterval", "10"},
            {"debug", "0"}, {"usetpid", "0"}, {"preprocessbidifile", "0"}, {"outcomingpath", Root & "ToLIS/"},
            {"dakolinktopath", Root & "ToLink/"}, {"dakolinkfrompath", Root & "FromLink/"}}
        For Each strSetting As String In settings
            values(strSetting.Split("="c)(0)) = strSetting.Split("="c)(1)
        Next
        Dim strXml As String = "<superulisaconfig><database><databasename>SuperULISA</databasename><server>" & values("server") &
            "</server><user>superulisa</user><password>superulisa</password></database><configuration>"
        For Each item As KeyValuePair(Of String, String) In values
            If item.Key <> "server" Then strXml &= "<" & item.Key & ">" & item.Value & "</" & item.Key & ">"
        Next
        File.WriteAllText(ServicePath & "SuperULISAConfig.xml", strXml & "</configuration></superulisaconfig>")
    End Sub

    ''' <summary>
    ''' Starts the service as its OnStart does.
    ''' </summary>
    Public Sub Start()
        Running = New SuperULISA()
        Running.StartExecution()
    End Sub

    Public Sub [Stop]()
        If Running IsNot Nothing Then Running.StopExecution()
        Running = Nothing
    End Sub

    ''' <summary>
    ''' Starts the service in a process of its own, as the README's start command does, with the
    ''' given PATH, and waits for the end of its configuration block.
    ''' </summary>
    Public Function StartHost(ByVal strPath As String) As Process
        Dim info As New ProcessStartInfo("mono-service", "--debug -d:'" & Root & "' -l:'" & Root & "SuperULISAService.lock' '" & ServicePath & "SuperULISAService.exe'")
        info.UseShellExecute = False
        info.EnvironmentVariables("PATH") = strPath
        StartHost = Process.Start(info)
        Assert.True(WaitFor(Function() DebugLog().Contains("Filters")))
    End Function

    ''' <summary>
    ''' Stops a service started by StartHost, as the README stops it.
    ''' </summary>
    Public Shared Sub StopHost(ByVal host As Process)
        Process.Start("kill", "-TERM " & host.Id).WaitForExit()
        host.WaitForExit()
    End Sub

    ''' <summary>
    ''' Waits up to 15 seconds for a condition.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(15)
        While Not condition()
            If Now > limit Then Return False
            Threading.Thread.Sleep(100)
        End While
        Return True
    End Function

    ''' <summary>
    ''' A text file's content, or "" when it does not exist. It is read without keeping the service
    ''' from writing it at the same time.
    ''' </summary>
    Public Shared Function ReadText(ByVal strFile As String) As String
        If Not File.Exists(strFile) Then Return ""
        Using reader As New StreamReader(New FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Function DebugLog() As String
        Return ReadText(ServicePath & "SuperULISADebug.log")
    End Function

    Public Function ScriptLog() As String
        Return ReadText(Root & "WScript.log")
    End Function

    ''' <summary>
    ''' Puts a file into a folder in one step, as a finished file arrives: it is written beside the
    ''' folders, then moved in.
    ''' </summary>
    Public Sub Drop(ByVal strFolder As String, ByVal strName As String, ByVal strContent As String)
        File.WriteAllText(Root & strName, strContent)
        File.Move(Root & strName, Root & strFolder & "/" & strName)
    End Sub

    Public Function Files(ByVal strFolder As String) As String()
        If Not Directory.Exists(Root & strFolder) Then Return New String() {}
        Return Array.ConvertAll(Directory.GetFiles(Root & strFolder), Function(f) Path.GetFileName(f))
    End Function

    ''' <summary>
    ''' Runs SQL on the database file directly, with values given as name, value pairs, and returns
    ''' the first column of each row.
    ''' </summary>
    Public Function Sql(ByVal strSQL As String, ParamArray values() As Object) As List(Of String)
        Sql = New List(Of String)
        Using conn As New SqliteConnection("Data Source=" & Database)
            conn.Open()
            Dim command As New SqliteCommand(strSQL, conn)
            For i As Integer = 0 To values.Length - 1 Step 2
                command.Parameters.AddWithValue(values(i), values(i + 1))
            Next
            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Sql.Add(Convert.ToString(reader.GetValue(0)))
                End While
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        Server.Kill()
        Directory.Delete(Root, True)
    End Sub

End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
