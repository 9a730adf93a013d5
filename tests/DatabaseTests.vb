Imports System.IO
Imports Xunit

''' <summary>
''' The jobs that reach the database (usetpid = 1): messages dropped into the incoming folder are
''' imported through the modules' functions into the database stand-in's file.
''' </summary>
<Collection("Service")>
Public Class DatabaseTests

    ''' <summary>
    ''' Tests the service against the shared database file. The constructor resets the item tables
    ''' before each test. Each test then writes its settings with Configure and starts the service,
    ''' feeds a message through Import or a direct call, and checks the rows through Service.Sql.
    ''' One fixture serves every test of the Service collection, so only that reset keeps one test's
    ''' rows out of the next.
    ''' </summary>
    ReadOnly Service As ServiceFixture
    ReadOnly Root As String
    ''' <summary>
    ''' One case C1 with patient P1, specimen S1 and block B1, holding two slides, L1 and L2. Delete
    ''' later removes L2, so a test importing both expects only L1 to remain.
    ''' </summary>
    Const Items As String = "<add><case caseid=""C1""><patientid>P1</patientid><lastname>Doe</lastname></case>" &
        "<specimens caseid=""C1""><specimen><specimenid>S1</specimenid><tissuetype>Skin</tissuetype></specimen></specimens>" &
        "<blocks caseid=""C1""><block><specimenid>S1</specimenid><blockid>B1</blockid></block></blocks>" &
        "<slides caseid=""C1""><slide><specimenid>S1</specimenid><blockid>B1</blockid><slideid>L1</slideid><protocol>HE</protocol></slide>" &
        "<slide><specimenid>S1</specimenid><blockid>B1</blockid><slideid>L2</slideid><protocol>PAS</protocol></slide></slides></add>"
    ''' <summary>
    ''' Sets slide L1 to stained at Rack 1; this gives the "L1|HE|stained|Rack 1" row expected
    ''' further down.
    ''' </summary>
    Const Status As String = "<status><items><slides><caseid>C1</caseid><specimenid>S1</specimenid><blockid>B1</blockid><slideid>L1</slideid>" &
        "<status>stained</status><location>Rack 1</location></slides></items></status>"
    Const Delete As String = "<delete><slides caseid=""C1""><slide><specimenid>S1</specimenid><blockid>B1</blockid><slideid>L2</slideid></slide></slides></delete>"

    Public Sub New(ByVal fixture As ServiceFixture)
        Service = fixture
        Root = fixture.Root
        ' Acknowledged is reset so that the check on OP1 can only pass if the import sets it
        ' again.
        Service.Sql("DELETE FROM Cases; DELETE FROM Specimens; DELETE FROM Blocks; DELETE FROM Slides; DELETE FROM LISMessages; UPDATE Operations SET Acknowledged = 0")
    End Sub

    ''' <summary>
    ''' Drops a message into the incoming folder and waits until the service has taken it away.
    ''' </summary>
    Sub Import(ByVal strMessage As String)
        Service.Drop("Incoming", "m0001.xml", "<ulisa>" & strMessage & "</ulisa>")
        ' The file leaving Incoming is not taken alone as the end of the work. Requiring the log
        ' line as well keeps the assertions from reading the database before that pass has ended.
        Assert.True(ServiceFixture.WaitFor(Function() Not File.Exists(Root & "Incoming/m0001.xml") And Service.DebugLog().Contains("Ended executing pending incoming files")))
    End Sub

    <Fact>
    Public Sub StartReadsTheConfigurationAndThePathsFromTheDatabase()
        Service.Configure("usetpid=1")
        Service.Start()
        Dim strLog As String = Service.DebugLog()
        Assert.Contains("Bidirectional Active set as 1", strLog)
        Assert.Contains("Message type of 'status' on slide is set to 1", strLog)
        Assert.Contains("The Protocol (Protocols) is set to 1", strLog)
        ' Each WScript.log line is the time followed by each argument after a tab. This checks the
        ' Startup call's five folder arguments, in order.
        Assert.Contains(vbTab & "Startup" & vbTab & Root & "Incoming/" & vbTab & Root & "ToLink/" & vbTab & Root & "FromLink/" & vbTab & Root & "ToTPID/" & vbTab & Root & "FromTPID/", Service.ScriptLog())
    End Sub

    <Fact>
    Public Sub MessageElementsChangeTheDatabase()
        Service.Configure("usetpid=1")
        Service.Start()
        Import(Items & Status & "<updatecode><cases><case><DL_caseid>C1</DL_caseid><caseid>LIS-C1</caseid></case></cases></updatecode>" &
               "<ack status=""updateoperation""><operation>OP1</operation></ack><casecompleted><case caseid=""C1""/></casecompleted>" & Delete)
        ' The join on PatCode yields a row only if both the case and its patient were stored.
        ' LIS-C1 comes from updatecode and the final 1 from casecompleted.
        Assert.Equal({"C1|Doe|LIS-C1|1"}, Service.Sql("SELECT CaseCode || '|' || PatLastName || '|' || LISCode || '|' || Completed FROM Cases JOIN Patients USING (PatCode)"))
        Assert.Equal({"S1|Skin"}, Service.Sql("SELECT SpecimenCode || '|' || SpecimenType FROM Specimens"))
        Assert.Equal({"B1"}, Service.Sql("SELECT BlockCode FROM Blocks"))
        Assert.Equal({"L1|HE|stained|Rack 1"}, Service.Sql("SELECT SlideCode || '|' || ProtocolName || '|' || Status || '|' || Location FROM Slides"))
        Assert.Equal({"1"}, Service.Sql("SELECT Acknowledged FROM Operations WHERE OperationCode = 'OP1'"))
        Assert.Empty(Service.Files("Incoming/Errors"))
    End Sub

    ''' <summary>
    ''' Each file raises an event of its own, handled on a pool thread of its own, so the passes
    ''' that they start must not overlap. The service runs in a process of its own, as the README
    ''' starts it, and the files are moved in with one mv.
    ''' </summary>
    <Fact>
    Public Sub MessagesDroppedAtOnceAreAllImported()
        Service.Configure("usetpid=1", "debug=1")
        ' The fixture put its bin folder first on this PATH, so the separate process finds the
        ' script host there.
        Dim host As Process = Service.StartHost(Environment.GetEnvironmentVariable("PATH"))
        Try
            Assert.True(ServiceFixture.WaitFor(Function() Service.DebugLog().Contains("Debug: Executed procedure 'StartExecution'")))
            Dim strFiles As String = ""
            For i As Integer = 0 To 9
                ' The files are written in Root, outside Incoming, so none is seen half-written.
                ' Case codes C0 to C9 keep all ten rows distinct.
                File.WriteAllText(Root & "m000" & i & ".xml", "<ulisa><add><case caseid=""C" & i & """><patientid>0</patientid></case></add></ulisa>")
                strFiles &= "'" & Root & "m000" & i & ".xml' "
            Next
            ' One mv moves all ten files, so their events arrive together and their passes would
            ' overlap if nothing kept them apart.
            Process.Start("mv", strFiles & "'" & Root & "Incoming/'").WaitForExit()
            Assert.True(ServiceFixture.WaitFor(Function() Service.Files("Incoming").Length = 0 And Service.Sql("SELECT MessageID FROM LISMessages").Count = 10))
            Assert.Equal(10, Service.Sql("SELECT CaseCode FROM Cases").Count)
            ' ReadText returns "" both for an empty log and for a missing one.
            Assert.Equal("", ServiceFixture.ReadText(Service.ServicePath & "SuperULISAError.log"))
        Finally
            ServiceFixture.StopHost(host)
        End Try
    End Sub

    ''' <summary>
    ''' Each item of a group gets its own tpidadded flag; an item without one gets 0.
    ''' </summary>
    <Fact>
    Public Sub TPIDFlagIsReadForEachItem()
        Service.Configure("usetpid=1")
        Service.Start()
        Dim strFlag As String = "<tpidadded>1</tpidadded>"
        ' Only the first item of each group carries the flag, so each query below expects 1 for it
        ' and 0 for the second.
        Import("<add><case caseid=""C1""/><specimens caseid=""C1""><specimen><specimenid>S1</specimenid><tissuetype>Skin</tissuetype>" & strFlag & "</specimen>" &
               "<specimen><specimenid>S2</specimenid><tissuetype>Skin</tissuetype></specimen></specimens>" &
               "<blocks caseid=""C1""><block><specimenid>S1</specimenid><blockid>B1</blockid>" & strFlag & "</block><block><specimenid>S1</specimenid><blockid>B2</blockid></block></blocks>" &
               "<slides caseid=""C1""><slide><specimenid>S1</specimenid><blockid>B1</blockid><slideid>L1</slideid><protocol>HE</protocol>" & strFlag & "</slide>" &
               "<slide><specimenid>S1</specimenid><blockid>B1</blockid><slideid>L2</slideid><protocol>HE</protocol></slide></slides></add>")
        Assert.Equal({"S1|1", "S2|0"}, Service.Sql("SELECT SpecimenCode || '|' || TPIDAdded FROM Specimens ORDER BY SpecimenCode"))
        Assert.Equal({"B1|1", "B2|0"}, Service.Sql("SELECT BlockCode || '|' || TPIDAdded FROM Blocks ORDER BY BlockCode"))
        Assert.Equal({"L1|1", "L2|0"}, Service.Sql("SELECT SlideCode || '|' || TPIDAdded FROM Slides ORDER BY SlideCode"))
    End Sub

    ''' <summary>
    ''' With the bidirectional export off, nothing takes files from the bidi folder, so they must not
    ''' keep the pass going: the start ends and messages are still imported.
    ''' </summary>
    <Fact>
    Public Sub FileInTheBidiFolderWithBidiOffDoesNotHoldUpThePass()
        Service.Configure("usetpid=1")
        ' This changes the shared database, so the Finally restores it; otherwise later tests
        ' would start with the export off.
        Service.Sql("UPDATE SuperULISAConfig SET ConfigValue = '0' WHERE ConfigKeyName = 'Bidirectional Active'")
        Try
            File.WriteAllText(Root & "FromTPID/x0001.xml", "<ulisa/>")
            ' Start runs on a task with a 15-second limit, so a start that never ends fails the
            ' test instead of hanging it.
            Assert.True(Threading.Tasks.Task.Run(AddressOf Service.Start).Wait(15000), "the start did not end")
            Import("<add><case caseid=""C1""/></add>")
            Assert.Equal({"C1"}, Service.Sql("SELECT CaseCode FROM Cases"))
            ' x0001.xml still lying in FromTPID shows that nothing took it.
            Assert.Equal({"x0001.xml"}, Service.Files("FromTPID"))
        Finally
            Service.Sql("UPDATE SuperULISAConfig SET ConfigValue = '1' WHERE ConfigKeyName = 'Bidirectional Active'")
        End Try
    End Sub

    <Fact>
    Public Sub GetListWritesTheListFileToTheLISFolder()
        Service.Configure("usetpid=1")
        Service.Start()
        Import("<getlist listname=""protocols""/>")
        ' The HE row of the protocols list in ListItems becomes the first item of the written
        ' file.
        Assert.Contains("<list><item><code>HE</code><name>Hematoxylin and eosin</name></item>", ServiceFixture.ReadText(Root & "ToLIS/protocols.xml"))
    End Sub

    <Fact>
    Public Sub SpecimenOfAnUnknownCaseSendsTheMessageToErrors()
        Service.Configure("usetpid=1")
        Service.Start()
        Import("<add><specimens caseid=""C9""><specimen><specimenid>S1</specimenid><tissuetype>Skin</tissuetype></specimen></specimens></add>")
        ' The failed file is renamed in upper case and given a dash and 14 digits.
        Assert.Matches("^M0001-\d{14}\.xml$", Assert.Single(Service.Files("Incoming/Errors")))
        Assert.Empty(Service.Sql("SELECT SpecimenCode FROM Specimens"))
    End Sub

    <Fact>
    Public Sub ExportedMessagesReachTheLISFolder()
        Service.Configure("usetpid=1")
        Service.Start()
        Service.Sql("INSERT INTO OutgoingMessages (FileName, MessageXML) VALUES ('e0001.xml', '<ulisa/>')")
        ' ExportBiDiFiles is called directly. The row goes first to FromTPID (the export folder
        ' set by the fixture) and from there to ToLIS, so the wait needs FromTPID empty again.
        ExportBiDiFiles()
        Assert.True(ServiceFixture.WaitFor(Function() Service.Files("ToLIS").Length > 0 And Service.Files("FromTPID").Length = 0))
        Assert.Contains(Service.Files("ToLIS"), Function(f) f.StartsWith("E0001-"))
        Assert.Empty(Service.Sql("SELECT FileName FROM OutgoingMessages"))
    End Sub

    <Fact>
    Public Sub ParsedMessagesAreRecorded()
        Service.Configure("usetpid=1")
        ' The service is not started; InitializeVariables loads the settings written by Configure
        ' before the file is parsed directly.
        InitializeVariables()
        File.WriteAllText(Root & "Incoming/M0001.xml", "<ulisa>" & Items & Status & Delete & "</ulisa>")
        ParseXMLIncomingFile(Root & "Incoming/M0001.xml")
        ' One row per element, in document order. Status is recorded as update, and Path is the
        ' folder with its trailing slash.
        Assert.Equal({"add|M0001.xml|" & Root & "Incoming/", "update|M0001.xml|" & Root & "Incoming/", "delete|M0001.xml|" & Root & "Incoming/"},
                     Service.Sql("SELECT MessageType || '|' || FileName || '|' || Path FROM LISMessages ORDER BY MessageID"))
        Assert.StartsWith("<status><items>", Service.Sql("SELECT Message FROM LISMessages WHERE MessageType = 'update'")(0))
    End Sub

End Class
