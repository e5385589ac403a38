Imports System.Diagnostics
Imports System.Text
Imports BrivaVio.QUASAREL

' The collection tests change the working folder, so nothing here runs in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built program under Mono in a fresh working folder. The kernel32 stand-in reaches
''' it through LD_PRELOAD, which the test command sets and the child process inherits.
''' </summary>
Public Class ProgramRunTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary
    ''' folder, which becomes the child process's working folder.
    ''' </summary>
    Private ReadOnly workDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' The arguments are joined with single spaces and not quoted, so each argument must be free of
    ''' spaces to reach the program as one argument. Only the executable path is quoted.
    ''' </summary>
    Private Function Run(ParamArray args As String()) As Tuple(Of Integer, String)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BrivaVio.exe") & """ " & String.Join(" ", args))
        info.WorkingDirectory = workDir
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        ' Standard output is read to the end before waiting, so a child that fills the pipe cannot
        ' block while the test waits for it. If the child is still running after 60 seconds,
        ' WaitForExit returns False and the assertion fails.
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(60000))
            Return Tuple.Create(p.ExitCode, output)
        End Using
    End Function

    <Fact>
    Public Sub TooFewArgumentsShowUsage()
        ' Two arguments are fewer than the usage line asks for, so the run must stop with BAD_ARGS
        ' and print the usage text.
        Dim result = Run("a", "b")
        Assert.Equal(CInt(QUASARELReturnCodes.BAD_ARGS), result.Item1)
        Assert.Contains("BrivaVio <authenticator> <output file>", result.Item2)
    End Sub

    <Fact>
    Public Sub RejectedAuthenticatorExitsWithoutLog()
        ' The core folder is passed as a third argument. The assertions then require that the
        ' rejected authenticator exits with BAD_AUTH before either the log file or the output file
        ' is created in the working folder.
        Dim result = Run("BDR.admin2010#qua", "out.rlist.txt", CollectionTests.CoreDir)
        Assert.Equal(CInt(QUASARELReturnCodes.BAD_AUTH), result.Item1)
        Assert.False(File.Exists(Path.Combine(workDir, "BrivaVio.log.txt")))
        Assert.False(File.Exists(Path.Combine(workDir, "out.rlist.txt")))
        Assert.True(CheckForFailedAuthenticator("BDR.admin"))
    End Sub

    <Fact>
    Public Sub TestDataIsCopied()
        ' The program is run with no arguments. It must exit with 0 and copy this file's content
        ' unchanged into the name without "-testdata".
        File.WriteAllText(Path.Combine(workDir, "QUASARELCoreInfo-testdata.rlist.txt"), "(sample=1)")
        Assert.Equal(0, Run().Item1)
        Assert.Equal("(sample=1)", File.ReadAllText(Path.Combine(workDir, "QUASARELCoreInfo.rlist.txt")))
    End Sub
End Class

''' <summary>
''' Calls the collection behind the authenticator against the Core stand-in, with a state file
''' that each test writes. The stand-in assembly loads once per process, so all tests share one
''' Core folder.
''' </summary>
Public Class CollectionTests
    ''' <summary>
    ''' The first character of each agent id becomes the agent's host name in AgentXml: "2" and "3"
    ''' give "host 2" and "host 3". The test that splits the output per agent depends on this.
    ''' </summary>
    Private Const CORE_ID As String = "11111111-1111-1111-1111-111111111111"
    Private Const AGENT1 As String = "22222222-2222-2222-2222-222222222222"
    Private Const AGENT2 As String = "33333333-3333-3333-3333-333333333333"

    ''' <summary>
    ''' Lazy makes the copy happen once per process. The stub reads core-state.xml from the folder
    ''' of its own loaded assembly, so the folder that each test writes its state into must hold the
    ''' loaded copy of the DLL.
    ''' </summary>
    Private Shared ReadOnly coreFolder As New Lazy(Of String)(
        Function()
            Dim testDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            ' From the test output folder, the path climbs five levels. It then goes down into the
            ' stub project's output for the same build configuration, which is the name of the
            ' parent folder, and net48.
            Dim stubDll As String = Path.Combine(testDir.FullName, "..", "..", "..", "..", "..", "stubs", "CoreClient", "bin", testDir.Parent.Name, "net48", "CoreClient.dll")
            Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "core-" & Guid.NewGuid().ToString("N"))).FullName
            File.Copy(stubDll, Path.Combine(folder, "CoreClient.dll"))
            Return folder
        End Function)

    Private ReadOnly workDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    Public Shared ReadOnly Property CoreDir As String
        Get
            Return coreFolder.Value
        End Get
    End Property

    ''' <summary>
    ''' This builds an element named after the status area, with Message and Status children, in the
    ''' shape StatusInfo deserializes from.
    ''' </summary>
    Private Shared Function Status(name As String, message As String, value As String) As XElement
        Return <<%= name %>><Message><%= message %></Message><Status><%= value %></Status></>
    End Function

    Private Shared Function EventXml(owner As String, alert As Boolean, id As Integer) As XElement
        ' Boolean.ToString gives "True". XmlSerializer reads xs:boolean and accepts only lowercase
        ' "true" or "false", hence ToLower.
        Return <EventInfo><OwnerId><%= owner %></OwnerId><IsAlert><%= alert.ToString().ToLower() %></IsAlert><Id><%= id %></Id>
                   <Level>Info</Level><Message>Event <%= id %></Message><UtcTimestamp>2026-12-14T01:00:00</UtcTimestamp></EventInfo>
    End Function

    Private Shared Function JobXml(id As Integer, agent As String, ParamArray children As XElement()) As XElement
        ' Guid(id, 0, 0, eight zero bytes) formats as "0000000N-0000-0000-0000-000000000000" for a
        ' small id. For example, job 2 becomes "00000002-…", and the assertions match on that
        ' prefix. Agent ids go in <guid> items because AgentIdsCollection is a List(Of Guid).
        Return <BackgroundJobInfo><Id><%= New Guid(id, 0, 0, New Byte(7) {}) %></Id><StartTime>2026-12-14T01:00:00</StartTime>
                   <EndTime>2026-12-14T01:30:00</EndTime><Summary>Job <%= id %></Summary><Status>Succeeded</Status>
                   <JobClassName>SnapshotJob</JobClassName><EstimatedSecondsRemaining>90</EstimatedSecondsRemaining>
                   <Request><AgentIds><guid><%= agent %></guid></AgentIds></Request><ChildJobsInfo><%= children %></ChildJobsInfo></BackgroundJobInfo>
    End Function

    Private Shared Function AgentXml(id As String) As XElement
        Return <AgentInfo><Id><%= id %></Id><HostName>host <%= id.Substring(0, 1) %></HostName></AgentInfo>
    End Function

    ''' <summary>
    ''' Writes the Core's state, runs the collection and returns the rlist file it wrote.
    ''' </summary>
    Private Function Collect(statuses As XElement()) As String
        ' The events are arranged so each count can be checked. The core has alert 1 and
        ' non-alerts 2 and 3, AGENT1 has alert 4, and AGENT2 has none. Job 1 belongs to AGENT1
        ' with nested child 2, and job 3 belongs to AGENT2.
        Dim state = <CoreState>
                        <SystemInfo>
                            <CoreMetadata><CoreId><%= CORE_ID %></CoreId><HostName>core01</HostName>
                                <Processors><ProcessorInfo><Architecture>x64</Architecture><NumberOfCores>8</NumberOfCores></ProcessorInfo></Processors>
                            </CoreMetadata>
                            <CoreSettings><DisplayName>Core (main)</DisplayName><ClientTimeoutSettings/></CoreSettings>
                        </SystemInfo>
                        <Dashboard><Agents><%= AgentXml(AGENT1) %><%= AgentXml(AGENT2) %></Agents>
                            <Repositories><RepositoryInfo><Name>Repo A</Name></RepositoryInfo></Repositories></Dashboard>
                        <FailedServices><ServicesFailedToInitialize><string>Svc A</string><string>Svc B</string></ServicesFailedToInitialize></FailedServices>
                        <StatusSummary><%= statuses %></StatusSummary>
                        <Events><%= EventXml(CORE_ID, True, 1) %><%= EventXml(CORE_ID, False, 2) %><%= EventXml(CORE_ID, False, 3) %><%= EventXml(AGENT1, True, 4) %></Events>
                        <Jobs><%= JobXml(1, AGENT1, JobXml(2, AGENT1)) %><%= JobXml(3, AGENT2) %></Jobs>
                    </CoreState>
        ' Each call overwrites the single shared state file. This is safe only because the
        ' assembly attribute turns off parallel test runs.
        state.Save(Path.Combine(CoreDir, "core-state.xml"))

        Dim output As String = Path.Combine(workDir, "out.rlist.txt")
        Dim previousDir As String = Environment.CurrentDirectory
        ' The resolve handler is registered only around the collection and removed in Finally,
        ' together with restoring the working folder, so a failing collection leaves neither
        ' behind for the next test.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolveHandler
        Try
            Environment.CurrentDirectory = workDir
            WriteCoreInfo(output, CoreDir)
        Finally
            Environment.CurrentDirectory = previousDir
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolveHandler
        End Try
        ' The output must start with the UTF-8 byte order mark EF BB BF.
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, File.ReadAllBytes(output).Take(3).ToArray())
        Return File.ReadAllText(output, Encoding.UTF8)
    End Function

    Private Function Collect(ParamArray values As String()) As String
        ' The values are taken in the order agents, jobs, repositories, transfers. Only jobs and
        ' transfers carry messages, which the overall message joins as "Jobs late; Queue full".
        Return Collect({Status("AgentsStatus", "", values(0)), Status("JobsStatus", "Jobs late", values(1)),
                        Status("RepositoriesStatus", "", values(2)), Status("TransfersStatus", "Queue full", values(3))})
    End Function

    <Fact>
    Public Sub CoreInformationIsWrittenAsRList()
        ' With Ok, Warning, Ok and Error, the overall status must come out as Error.
        Dim rlist As String = Collect("Ok", "Warning", "Ok", "Error")

        ' The state has no Version, so it is written as an empty value. Spaces are encoded as "+",
        ' and the other characters as lowercase %xx, for example "(" as %28 and ", " as %2c+.
        Assert.StartsWith("(sysinfo=(metadata=(coreid=" & CORE_ID & ", version=, hostname=core01", rlist)
        Assert.Contains("cpus=(1=(architecture=x64, numberofcores=8))", rlist)
        ' The empty ClientTimeoutSettings element leaves both timeouts empty. With no ini file in
        ' the working folder, efsinfo stays empty.
        Assert.Contains("settings=(displayname=Core+%28main%29, installpath=, clientconnectiontimeout=, clientreadwritetimeout=), efsinfo=())", rlist)
        Assert.Contains("failedserviceinfo=(failedservices=Svc+A%2c+Svc+B)", rlist)
        Assert.Contains("overallstatus=(message=Jobs+late%3b+Queue+full, status=Error))", rlist)
        ' The core has one alert, so totalcount=1, and two non-alert events, so totalcount=2.
        ' ErrorDetails is null, which is written as "()". The space and colons of the timestamp
        ' are encoded as + and %3a.
        Assert.Contains(", firstalerts=(totalcount=1, events=(1=(id=1, level=Info, message=Event+1, repeatcount=0, timestamp=2026-12-14+01%3a00%3a00, errordetails=()))), firstevents=(totalcount=2, ", rlist)
        ' totaljobs=2 counts only top-level jobs 1 and 3, because the stub searches the top-level
        ' list and child job 2 is nested inside job 1.
        Assert.Contains("nightlyjobstatus=(), firstjobs=(totaljobs=2, jobs=(1=(id=", rlist)
        Assert.Contains("request=(agentids=(1=" & AGENT1 & "), agentid=" & AGENT1 & ")", rlist)
        Assert.Contains("eta=90", rlist)
        Assert.Contains("childjobs=(1=(id=00000002-", rlist)

        ' Each agent gets its own alerts, events and jobs.
        Dim agents As String() = rlist.Split({"hostname=host+"}, StringSplitOptions.None)
        Assert.Contains("firstalerts=(totalcount=1, events=(1=(id=4,", agents(1))
        ' AGENT1 has no non-alert events and one top-level job. Child job 2 also names AGENT1 but
        ' stays nested under job 1.
        Assert.Contains("firstevents=(totalcount=0, events=()), firstjobs=(totaljobs=1, jobs=(1=(id=00000001-", agents(1))
        Assert.Contains("firstalerts=(totalcount=0, events=()), firstevents=(totalcount=0, events=()), firstjobs=(totaljobs=1, jobs=(1=(id=00000003-", agents(2))
        ' The repository element has no Id, so it deserializes to an all-zero Guid.
        Assert.Contains("repositories=(1=(id=00000000-0000-0000-0000-000000000000, name=Repo+A,", rlist)
    End Sub

    <Fact>
    Public Sub ApplianceInfoComesFromTheIniFile()
        ' Under Mono on Linux this name is not rooted, and the backslashes are ordinary
        ' characters. Path.Combine therefore makes a single file in workDir whose name is the
        ' whole string. The BaseUrl in the first section must be ignored, and the spaces around
        ' "=" in the second section must be trimmed.
        File.WriteAllText(Path.Combine(workDir, "C:\Appliance\AA-CORE-VM.txt"),
                          "[Other]" & vbLf & "BaseUrl=wrong" & vbLf & "[AppAssure5]" & vbLf & "BaseUrl = https://core.example/" & vbLf & "BillableVolumes=/" & vbLf)
        Dim rlist As String = Collect("Ok", "Ok", "Ok", "Ok")

        ' The allocated size is the total byte size of "/" divided by 2^30 and rounded up, so 50.3
        ' GiB gives 51. The used size is not compared because it can change between the two
        ' readings.
        Dim totalGb As Double = Math.Ceiling(New DriveInfo("/").TotalSize / (1024 * 1024 * 1024))
        Assert.Contains("efsinfo=(baseurl=https%3a%2f%2fcore.example%2f, billablevolumes=%2f, billableallocatedgb=" & totalGb & ", billableusedgb=", rlist)
    End Sub

    <Theory>
    <InlineData("Ok", "Error", "Warning", "Ok", "Error")>
    <InlineData("Unknown", "Ok", "Warning", "Ok", "Warning")>
    <InlineData("Ok", "Unknown", "Ok", "Ok", "Ok")>
    Public Sub OverallStatusFoldsTheAreas(agents As String, jobs As String, repositories As String, transfers As String, expected As String)
        ' The trailing "))" anchors the match to the overall status, as in "status=Error))". The
        ' rows show that Error outranks Warning, that Warning outranks Ok, and that Unknown does
        ' not raise the result.
        Assert.Contains("status=" & expected & "))", Collect(agents, jobs, repositories, transfers))
    End Sub

    <Fact>
    Public Sub WrongCoreFolderIsRefused()
        Dim output As String = Path.Combine(workDir, "out.rlist.txt")
        ' workDir holds no CoreClient.dll, so Initialize throws with the folder in its message.
        ' The absence of the output file shows that this check runs before anything is written.
        Dim ex = Assert.Throws(Of FileNotFoundException)(Sub() WriteCoreInfo(output, workDir))
        Assert.Contains(workDir, ex.Message)
        Assert.False(File.Exists(output))
    End Sub

    <Fact>
    Public Sub ApiVersionPicksTheCallGeneration()
        EFSAAUtil.Initialize(CoreDir)
        Assert.Equal(New Version(6, 1, 0, 0), EFSAAUtil.Version())
        Assert.False(EFSAAUtil.VersionLessThan(6, 1))
        Assert.True(EFSAAUtil.VersionLessThan(6, 2))
        Assert.True(EFSAAUtil.VersionLessThanOrEqual(6, 1))
        Assert.False(EFSAAUtil.VersionLessThanOrEqual(6, 0))
    End Sub
End Class

Public Class EFSRListTests
    <Fact>
    Public Sub KeysAndValuesAreEncodedAndListsNested()
        ' The collection initializer calls Add(key, value) for each pair. A Nothing value must be
        ' written as empty, and a nested EFSRList as its own parenthesised list.
        Dim list As New EFSRList() From {
            {"a key", "x (y) & z"},
            {"empty", Nothing},
            {"nested", New EFSRList() From {{"n", 1}}}
        }
        ' The pairs are joined with ", ". In both keys and values, spaces become "+", and "(", ")"
        ' and "&" become %28, %29 and %26.
        Assert.Equal("(a+key=x+%28y%29+%26+z, empty=, nested=(n=1))", list.ToString())
    End Sub
End Class
