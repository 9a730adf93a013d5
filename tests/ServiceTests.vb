Imports System.IO
Imports Xunit

''' <summary>
''' The folder jobs of the service, run through SuperULISA as OnStart and OnStop join it, with files
''' dropped into the configured folders.
''' </summary>
<Collection("Service")>
Public Class ServiceTests

    ''' <summary>
    ''' xUnit runs the tests of the "Service" collection one after another, never in parallel, so
    ''' the tests that start the service here do not overlap.
    ''' </summary>
    ReadOnly Service As ServiceFixture
    ''' <summary>
    ''' Root is joined straight onto folder names such as "Incoming/", so it must end with a
    ''' separator; the expected log text is built from these exact joins.
    ''' </summary>
    ReadOnly Root As String

    Public Sub New(ByVal fixture As ServiceFixture)
        Service = fixture
        Root = fixture.Root
    End Sub

    <Fact>
    Public Sub StartWritesTheConfigurationAndCallsTheStartupScript()
        Service.Configure("scriptfilename=Super ULISA.vbs")
        Service.Start()
        Dim strLog As String = Service.DebugLog()
        Assert.Contains("Super Ulisa Configurations", strLog)
        Assert.Contains("Read incoming files (xml extension) from " & Root & "Incoming/", strLog)
        Assert.Contains("Export bidirectional files to " & Root & "ToLIS/", strLog)
        Assert.Contains("Bidirectional Active set as 1", strLog)
        ' The script log line has tab-separated fields: the script path, the action, then the
        ' Incoming, ToLink and FromLink folders, and two closing tabs that leave the trailing
        ' fields empty.
        Assert.Contains("\Super ULISA.vbs" & vbTab & "Startup" & vbTab & Root & "Incoming/" & vbTab & Root & "ToLink/" & vbTab & Root & "FromLink/" & vbTab & vbTab, Service.ScriptLog())
    End Sub

    ''' <summary>
    ''' The stop comes while a pass is still busy with the files; once that pass ends, a new file
    ''' must stay where it is.
    ''' </summary>
    <Fact>
    Public Sub StopCallsTheStopScriptAndLogsIt()
        Service.Configure()
        Service.Start()
        ' Dropping five files (m0000.xml to m0004.xml) keeps the pass busy long enough for the
        ' stop to arrive while it is running.
        For i As Integer = 0 To 4
            Service.Drop("Incoming", "m000" & i & ".xml", "<ulisa/>")
        Next
        ' Stopping only after the pass has begun ensures the stop meets a running pass rather than
        ' an idle service.
        Assert.True(ServiceFixture.WaitFor(Function() Service.DebugLog().Contains("Start executing pending")))
        Service.Stop()
        Assert.Contains(vbTab & "Stop" & vbTab & Root & "Incoming/", Service.ScriptLog())
        Assert.Contains("Stopped execution", Service.DebugLog())
        ' The running pass still empties Incoming after the stop, so the stop does not cut a pass
        ' short.
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("Incoming").Length = 0))
        ' Half a second gives the pass time to end before the next file is dropped.
        Threading.Thread.Sleep(500)
        Service.Drop("Incoming", "m0009.xml", "<ulisa/>")
        ' Two seconds is enough for a watcher that was still on to pick up m0009.xml; the file
        ' staying put shows the watchers are off.
        Threading.Thread.Sleep(2000)
        Assert.Equal({"m0009.xml"}, Service.Files("Incoming"))
    End Sub

    ''' <summary>
    ''' The content is XML for both extensions, so only the file names are checked.
    ''' </summary>
    <Theory>
    <InlineData("xml")>
    <InlineData("json")>
    Public Sub IncomingFileIsArchivedForwardedAndRemoved(ByVal strExtension As String)
        Service.Configure("parsefileextension=" & strExtension)
        Service.Start()
        Service.Drop("Incoming", "m0001." & strExtension, "<ulisa/>")
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("ToLink").Length = 1))
        ' The forwarded name is upper-cased and gets a 14-digit suffix, so m0001.xml becomes
        ' something like M0001-<14 digits>.xml.
        Assert.Matches("^M0001-\d{14}\." & strExtension & "$", Service.Files("ToLink")(0))
        ' Assert.Single returns the one archived file, so the same pattern checks the copy in
        ' Incoming/Original.
        Assert.Matches("^M0001-\d{14}\." & strExtension & "$", Assert.Single(Service.Files("Incoming/Original")))
        Assert.Empty(Service.Files("Incoming"))
    End Sub

    ''' <summary>
    ''' A pass that fails while the bidi folder is missing must leave the watchers on, so that the
    ''' next file is handled once the folder is back.
    ''' </summary>
    <Fact>
    Public Sub PassThatFailsOnAMissingFolderLeavesTheWatchersOn()
        Service.Configure()
        Service.Start()
        ' Without FromLink, the pass that the next file starts fails.
        Directory.Delete(Root & "FromLink")
        Service.Drop("Incoming", "m0001.xml", "<ulisa/>")
        Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.ReadText(Service.ServicePath & "SuperULISAError.log").Contains("Error on 'ProcessFiles'")))
        Directory.CreateDirectory(Root & "FromLink")
        Service.Drop("Incoming", "m0002.xml", "<ulisa/>")
        ' Two files in ToLink means m0001.xml, left behind by the failed pass, is forwarded
        ' together with m0002.xml.
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("ToLink").Length = 2))
    End Sub

    <Fact>
    Public Sub PreprocessedIncomingFileKeepsOneExtension()
        Service.Configure("preprocess=1")
        Service.Start()
        Service.Drop("Incoming", "m0001.xml", "<ulisa/>")
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("ToLink").Length = 1))
        ' The script's "processed-" name keeps only one .xml, although the script was given a .tmp
        ' name.
        Assert.Matches("^processed-M0001-\d{14}\.xml$", Service.Files("ToLink")(0))
        ' The preprocessed file is kept in Incoming/PRC under the same name as in ToLink.
        Assert.Equal(Service.Files("ToLink"), Service.Files("Incoming/PRC"))
        Assert.Contains(vbTab & "Preprocess" & vbTab & Root & "Incoming/" & vbTab & "m0001.xml" & vbTab & "processed-M0001.tmp" & vbTab & Root & "ToLink/", Service.ScriptLog())
    End Sub

    <Fact>
    Public Sub BidiFileIsArchivedAndWrittenToTheLISFolder()
        Service.Configure()
        Service.Start()
        Service.Drop("FromLink", "a0001.xml", "<ulisa/>")
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("ToLIS").Length = 1))
        Assert.Matches("^A0001-\d{14}\.xml$", Service.Files("ToLIS")(0))
        ' The archive in FromLink/Original holds the same names as ToLIS.
        Assert.Equal(Service.Files("ToLIS"), Service.Files("FromLink/Original"))
        Assert.Empty(Service.Files("FromLink"))
    End Sub

    <Fact>
    Public Sub PreprocessedBidiFileGoesThroughPRCAndFinishedSlideStaysBack()
        Service.Configure("preprocessbidifile=1")
        Service.Start()
        Service.Drop("FromLink", "b0001.xml", "<ulisa/>")
        ' c0001.xml carries a staining_finished status, which must keep it out of ToLIS.
        Service.Drop("FromLink", "c0001.xml", "<ulisa><status value=""staining_finished""/></ulisa>")
        ' Both files must be archived and FromLink emptied before the checks run.
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("FromLink/Original").Length = 2 And Service.Files("FromLink").Length = 0))
        Assert.Contains(vbTab & "ProcessBidiFile" & vbTab & Root & "FromLink/" & vbTab & "b0001.xml", Service.ScriptLog())
        ' The predicate picks the B0001 entry out of FromLink/PRC, which may hold other files.
        Assert.Matches("^processed-B0001-\d{14}\.xml$", Assert.Single(Service.Files("FromLink/PRC"), Function(f) f.Contains("B0001")))
        ' ToLIS holds only B0001, so the finished slide was archived but not sent on.
        Assert.Matches("^B0001-\d{14}\.xml$", Assert.Single(Service.Files("ToLIS")))
    End Sub

    <Fact>
    Public Sub PassWithGetDataCallsTheGetDataScript()
        Service.Configure("getdata=1")
        Service.Start()
        Service.Drop("Incoming", "m0001.xml", "<ulisa/>")
        Assert.True(ServiceFixture.WaitFor(Function() Service.ScriptLog().Contains("GetData")))
        ' GetData receives the same folder fields as Startup.
        Assert.Contains(vbTab & "GetData" & vbTab & Root & "Incoming/" & vbTab & Root & "ToLink/" & vbTab & Root & "FromLink/" & vbTab & vbTab, Service.ScriptLog())
    End Sub

    ''' <summary>
    ''' The incoming folder is made anew after the start, so the watcher of the old one misses the
    ''' file put into it: only the pass that the deletion starts finds it.
    ''' </summary>
    <Fact>
    Public Sub DeletionInTheDestinationFolderStartsAPass()
        Service.Configure("usetpid=1", "debug=1")
        ' D0001.xml exists before the start, so it can later be deleted from the destination
        ' folder.
        File.WriteAllText(Root & "ToTPID/D0001.xml", "<ulisa/>")
        Service.Start()
        ' Recreating Incoming after the start leaves the existing watcher on the old folder.
        Directory.Delete(Root & "Incoming", True)
        Directory.CreateDirectory(Root & "Incoming")
        Service.Drop("Incoming", "m0001.xml", "<ulisa/>")
        Threading.Thread.Sleep(1000)
        ' After a second the file is still there, so nothing has seen it yet.
        Assert.Single(Service.Files("Incoming"))
        ' This deletion alone has to start the pass that handles m0001.xml.
        File.Delete(Root & "ToTPID/D0001.xml")
        Assert.True(ServiceFixture.WaitFor(Function() Service.DebugLog().Contains("Debug: Executed procedure 'logFileImported'")))
        Assert.Contains("Debug: Executed procedure 'ProcessPendingIncomingFiles' using strPath '" & Root & "Incoming/'", Service.DebugLog())
        Assert.Empty(Service.Files("Incoming"))
    End Sub

    <Fact>
    Public Sub FailureIsLoggedAndReportedOnce()
        ' A DAKO link target path that does not exist makes PosUpdates fail.
        Service.Configure("dakolinktopath=" & Root & "Missing/")
        Service.Start()
        ' The error log is read right after Start, with no wait.
        Dim strErrors As String = ServiceFixture.ReadText(Service.ServicePath & "SuperULISAError.log")
        ' Exactly one "Error on '" entry shows that the failure was not logged again.
        Assert.Single(Text.RegularExpressions.Regex.Matches(strErrors, "Error on '"))
        Assert.Contains("Error on 'PosUpdates'", strErrors)
        Dim strScriptLog As String = Service.ScriptLog()
        ' The failure is also passed to the script exactly once, as a SuperULISAServiceError call.
        Assert.Single(Text.RegularExpressions.Regex.Matches(strScriptLog, "SuperULISAServiceError"))
        Assert.Contains("SuperULISAServiceError" & vbTab & "Error on 'PosUpdates'", strScriptLog)
    End Sub

    ''' <summary>
    ''' Without the script host, its failure is logged once and not reported through it again. The
    ''' service runs in a process of its own, with the stand-in's folder left off its PATH.
    ''' </summary>
    <Fact>
    Public Sub FailureToStartTheScriptHostIsLoggedOnce()
        Service.Configure()
        ' Removing Root's bin folder from PATH means the script host cannot be found there; the
        ' colon matches a Unix-style PATH.
        Dim host As Process = Service.StartHost(Environment.GetEnvironmentVariable("PATH").Replace(Root & "bin:", ""))
        Try
            Dim strErrorLog As String = Service.ServicePath & "SuperULISAError.log"
            Assert.True(ServiceFixture.WaitFor(Function() ServiceFixture.ReadText(strErrorLog).Contains("Error on 'ExecuteScript'")))
            ' One more second gives a repeated report time to appear before the count is checked.
            Threading.Thread.Sleep(1000)
            Assert.Single(Text.RegularExpressions.Regex.Matches(ServiceFixture.ReadText(strErrorLog), "Error on '"))
        Finally
            ' The host process is stopped even if an assertion fails.
            ServiceFixture.StopHost(host)
        End Try
    End Sub

    <Fact>
    Public Sub DebugModeWritesTraceLinesAndStillCallsScripts()
        Service.Configure("debug=1")
        Service.Start()
        ' Debug mode adds trace lines and still calls the Startup script.
        Assert.Contains("Debug: Executed procedure 'ScriptStartup'", Service.DebugLog())
        Assert.Contains(vbTab & "Startup" & vbTab & Root & "Incoming/", Service.ScriptLog())
    End Sub

End Class
