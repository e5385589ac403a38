' Collects status data from a backup core service through a late-bound client and saves it as one
' UTF-8 RList text file named on the command line. Main checks the arguments and the
' authenticator, sends console output to a log file, and calls WriteCoreInfo. WriteCoreInfo
' initializes the API, fetches system, dashboard, status, event, alert and job data, and passes
' each result through the Convert functions into nested EFSRList values. The module field
' coreClient must stay set until conversion ends, because the per-agent and per-job converters
' make further client calls. Version checks choose between older per-core calls and the
' search-parameter calls used from 6.0 on.
Imports System.IO
Imports System.Text
Imports BrivaVio.QUASAREL


Module BrivaVio

    ''' <summary>
    ''' Standard output handle identifier passed to GetStdHandle.
    ''' </summary>
    Private Const STD_OUTPUT_HANDLE As Integer = -11
    ''' <summary>
    ''' Code page used to encode text written to the allocated console window.
    ''' </summary>
    Private Const MY_CODE_PAGE As Integer = 437

    ''' <summary>
    ''' Late-bound client set by WriteCoreInfo. ConvertDashboardInfoAgent and ConvertBackgroundJob
    ''' read it during conversion, so it is cleared only after the RList is built.
    ''' </summary>
    Private coreClient As Object
    ''' <summary>
    ''' The log stream and writer are kept in fields so FinalizeLogging can close them after Main's
    ''' work ends.
    ''' </summary>
    Private logFS As FileStream
    Private logSW As StreamWriter

    ''' <summary>
    ''' Core service directory returned by EFSAAUtil.Initialize in WriteCoreInfo.
    ''' AssemblyResolveHandler probes it for DLLs the runtime cannot find.
    ''' </summary>
    Private validatedAACorePath As String

    Private Declare Function GetStdHandle Lib "kernel32.dll" (ByVal nStdHandle As Integer) As IntPtr

    Private Declare Function AllocConsole Lib "kernel32.dll" () As Integer

    ''' <summary>
    ''' Declared Ansi with a ByVal String buffer, so VB marshals the string as a writable fixed
    ''' buffer and copies the API's text back into the caller's variable. CollectQUASARELInfo
    ''' depends on this.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String,
                                              ByVal lpKeyName As String,
                                              ByVal lpDefault As String,
                                              ByVal lpReturnedString As String,
                                              ByVal nSize As Integer,
                                              ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Converter delegates are built once and held as Object so ConvertAACollection can receive
    ''' them through late binding. Each one maps a single collection element to an EFSRList or a
    ''' string.
    ''' </summary>
    Private ReadOnly FuncConvertMetadataProcessor As Object = New DelegateConvertCollectionValue(AddressOf ConvertMetadataProcessor)
    Private ReadOnly FuncConvertMetadataVolume As Object = New DelegateConvertCollectionValue(AddressOf ConvertMetadataVolume)
    Private ReadOnly FuncConvertMetadataIPAddress As Object = New DelegateConvertCollectionValue(AddressOf ConvertMetadataIPAddress)
    Private ReadOnly FuncConvertDashboardInfoAgent As Object = New DelegateConvertCollectionValue(AddressOf ConvertDashboardInfoAgent)
    Private ReadOnly FuncConvertDashboardInfoRepository As Object = New DelegateConvertCollectionValue(AddressOf ConvertDashboardInfoRepository)
    Private ReadOnly FuncConvertEventInfo As Object = New DelegateConvertCollectionValue(AddressOf ConvertEventInfo)
    Private ReadOnly FuncConvertBackgroundJob As Object = New DelegateConvertCollectionValue(AddressOf ConvertBackgroundJob)
    Private ReadOnly FuncConvertAgentIdsEntry As Object = New DelegateConvertCollectionValue(AddressOf ConvertAgentIdsEntry)

    ''' <summary>
    ''' Gives the process a console window and points both Console.Out and Console.Error at its
    ''' output handle; this is used only to show the usage text. AutoFlush makes the text appear at
    ''' once, before Main sleeps and exits.
    ''' </summary>
    Sub RedirectOutputToConsoleWindow()
        AllocConsole()

        Dim stdHandle As IntPtr = GetStdHandle(STD_OUTPUT_HANDLE)
        Dim safeFileHandle As New Microsoft.Win32.SafeHandles.SafeFileHandle(stdHandle, True)
        Dim fileStream As New FileStream(safeFileHandle, FileAccess.Write)
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(MY_CODE_PAGE)

        Dim standardOutput As New StreamWriter(fileStream, encoding)

        standardOutput.AutoFlush = True
        Console.SetOut(standardOutput)
        Console.SetError(standardOutput)
    End Sub

    ''' <summary>
    ''' Replaces Console.Out and Console.Error with an auto-flushed writer over BrivaVio.log.txt, so
    ''' every later WriteLine lands in the log. Any failure is swallowed.
    ''' </summary>
    Sub SetupLogging()
        Try
            logFS = New FileStream("BrivaVio.log.txt", FileMode.Create)
            logSW = New StreamWriter(logFS)
            logSW.AutoFlush = True

            Console.SetOut(logSW)
            Console.SetError(logSW)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Closes the writer before its stream. Errors are swallowed because this runs inside Main's
    ''' Finally block.
    ''' </summary>
    Sub FinalizeLogging()
        Try
            If logSW IsNot Nothing Then
                logSW.Close()
            End If
            If logFS IsNot Nothing Then
                logFS.Close()
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the authenticator is rejected, and Main then exits with BAD_AUTH. Any
    ''' length other than 17 is rejected before the substrings are read, which keeps Substring from
    ''' running past the end of a short string.
    ''' </summary>
    Public Function CheckForFailedAuthenticator(auth As String) As Boolean
        Dim failure As Boolean

        If (auth.Length <> 17) Then
            failure = True
        ElseIf (auth.Substring(0, 3).Equals("BDR") = False) OrElse
                (auth.Substring(3, 1).Equals(".") = False) OrElse
                (auth.Substring(4, 5).Equals("admin") = False) OrElse
                (auth.Substring(9, 4).Equals("2010") = False) OrElse
                (auth.Substring(13, 1).Equals("#") = False) OrElse
                (auth.Substring(14, 3).Equals("quasarel") = False) Then
            failure = True
        Else
            failure = False
        End If

        Return failure
    End Function

    ''' <summary>
    ''' Runs when the runtime cannot bind an assembly. A name matched among this executable's
    ''' references is loaded from its CodeBase. Otherwise the simple name plus ".dll" is looked for
    ''' in validatedAACorePath, and returning Nothing lets the bind fail as usual.
    ''' </summary>
    Function AssemblyResolveHandler(source As Object, e As ResolveEventArgs) As System.Reflection.Assembly
        Dim name As New System.Reflection.AssemblyName(e.Name)
        Console.WriteLine("Resolving {0}", name.Name)
        Dim referencedAssembly = Array.Find(System.Reflection.Assembly.GetExecutingAssembly.GetReferencedAssemblies(), Function(p As System.Reflection.AssemblyName) p.Name.Equals(e.Name))
        Dim targetAssembly As System.Reflection.Assembly = Nothing
        If referencedAssembly Is Nothing Then
            Dim thisPath As String = Path.Combine(validatedAACorePath, name.Name & ".dll")
            If File.Exists(thisPath) Then
                targetAssembly = System.Reflection.Assembly.LoadFrom(thisPath)
            End If
        Else
            targetAssembly = System.Reflection.Assembly.LoadFrom(referencedAssembly.CodeBase)
        End If
        Return targetAssembly
    End Function

    ''' <summary>
    ''' Registers the resolver before anything else, so core assemblies loaded later through the API
    ''' can be found. Every failure from WriteCoreInfo is logged, and shutdown steps run in the
    ''' Finally block.
    ''' </summary>
    <STAThread()>
    Sub Main()
        Dim filename As String

        Try
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf AssemblyResolveHandler

            filename = "QUASARELCoreInfo.rlist.txt"
            Dim testdata = "QUASARELCoreInfo-testdata.rlist.txt"

            ' When the test data file exists in the working folder, it is copied over the default
            ' output name and the process exits with code 0 without contacting the core.
            If File.Exists(testdata) Then
                File.Copy(testdata, filename, True)

                Environment.Exit(0)
            End If

            Dim cargs As String() = Environment.GetCommandLineArgs()

            ' The argument array holds the executable path at index 0, so three user arguments
            ' give a length of 4. Anything shorter shows usage for ten seconds and then exits with
            ' BAD_ARGS.
            If (cargs.Length <= 3) Then
                RedirectOutputToConsoleWindow()

                Console.WriteLine("BrivaVio <authenticator> <output file> <path to AppAssure CoreService dir>")

                Threading.Thread.Sleep(10000)

                Environment.Exit(QUASARELReturnCodes.BAD_ARGS)
            End If

            Dim auth = cargs(1)
            filename = cargs(2)
            Dim aaPath = cargs(3)

            ' The check runs before logging is set up, so a rejected authenticator leaves no log
            ' file.
            If CheckForFailedAuthenticator(auth) Then
                Environment.Exit(QUASARELReturnCodes.BAD_AUTH)
            End If

            ' From here on, all Console output goes to BrivaVio.log.txt in the working folder.
            ' FileMode.Create truncates any earlier log. If setup fails, output silently stays
            ' on the previous writer.
            SetupLogging()

            WriteCoreInfo(filename, aaPath)
        Catch e As Exception
            ' Exceptions that reach here, including a failed final job-count fallback, go to the
            ' log, and no SUCCESS line is written.
            Console.WriteLine("ERROR: " + e.ToString())
        Finally
            ' Shutdown steps sit in separate Try blocks, so a failure to shut down the logger
            ' still lets the log file close and the exit thread start.
            Try
                Console.WriteLine("Shutting down API...")

                EFSAAUtil.ShutdownLogger()
            Catch

            End Try

            Try

                FinalizeLogging()
                EFSAAUtil.CreateAppExitThread()

            Catch

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' EFSAAUtil.Initialize runs first and sets validatedAACorePath for the resolver, before the
    ''' version checks and client creation below. All core data is fetched first and converted
    ''' afterwards, but conversion still calls coreClient for agents and jobs.
    ''' </summary>
    Sub WriteCoreInfo(filename As String, aaPath As String)
            Console.WriteLine("Initializing API...")
            validatedAACorePath = EFSAAUtil.Initialize(aaPath)
            EFSAACOREUtil.Initialize()

            Console.WriteLine("CORE version {0}", EFSAAUtil.Version().ToString())

            Console.WriteLine("Getting CORE client...")
            coreClient = EFSAACOREUtil.GetCoreClient()


            Console.WriteLine("Getting CORE system information...")
            ' coreClient is typed Object, so every member is resolved at run time. A missing
            ' member throws MissingMemberException and, outside a Try, aborts the whole run.
            Dim coreSysInfo As Object = coreClient.StatusSummaryManagement.GetCoreSystemInfo()

            Console.WriteLine("Getting CORE dashboard information...")
            Dim coreDashboardInfo As Object = coreClient.StatusSummaryManagement.GetDashboardInfo()

            Console.WriteLine("Getting CORE failed services information...")
            Dim coreFailedServicesInfo As Object = coreClient.StatusSummaryManagement.GetFailedServicesInfo()

            Console.WriteLine("Getting CORE status information...")
            Dim coreStatusInfo As Object = coreClient.StatusSummaryManagement.GetStatusSummary()

            Dim coreNightlyJobStatus As Object
            Console.WriteLine("Getting CORE nightly job status...")
            coreNightlyJobStatus = coreClient.NightlyJobsManagement.GetNightlyJobsStatus()

            ' Totals default to 0 and collections to Nothing, so a failed fetch below still yields
            ' a "totalcount" of 0 and an empty "events" list.
            Dim firstAlertsTotal As Integer = 0
            Dim firstAlerts As Object = Nothing
            Dim firstEventsTotal As Integer = 0
            Dim firstEvents As Object = Nothing

            ' Before 6.0, alerts and events come from per-core calls that take page size and page
            ' number as strings: 100 alerts and 500 events from page 1.
            If (EFSAAUtil.VersionLessThan(6, 0)) Then
                Console.WriteLine("Getting CORE alerts...")
                firstAlertsTotal = CInt(coreClient.EventsManagement.GetCoreAlertsCount())
                firstAlerts = coreClient.EventsManagement.GetCoreAlertsByPage("100", "1")

                Console.WriteLine("Getting CORE events...")
                firstEventsTotal = CInt(coreClient.EventsManagement.GetCoreEventsCount())
                firstEvents = coreClient.EventsManagement.GetCoreEventsByPage("500", "1")
            Else
                ' From 6.0, one search-parameter builder serves both queries: True selects alerts
                ' and False selects events, both scoped by the core's CoreId. Each fetch has its
                ' own Try, so a failed alert query does not stop the event query.
                Try
                    Dim sp As Object

                    Console.WriteLine("Getting CORE alerts...")
                    sp = EFSAAUtil.CreateEventSearchParameters(coreSysInfo.CoreMetadata.CoreId, True)

                    firstAlertsTotal = CInt(coreClient.EventsManagement.GetEventsCount(sp))
                    firstAlerts = coreClient.EventsManagement.GetEventsByPage("100", "1", sp)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                    Console.WriteLine(ex.StackTrace)
                End Try

                Try
                    Dim sp As Object

                    Console.WriteLine("Getting CORE events...")
                    sp = EFSAAUtil.CreateEventSearchParameters(coreSysInfo.CoreMetadata.CoreId, False)

                    firstEventsTotal = CInt(coreClient.EventsManagement.GetEventsCount(sp))
                    firstEvents = coreClient.EventsManagement.GetEventsByPage("500", "1", sp)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End If


            Console.WriteLine("Getting CORE task information...")

            Dim firstJobsTotal As Integer = 0
            Dim jobSearchParams As Object = Nothing
            Dim firstJobs As Object

            ' A failure to build job search parameters leaves jobSearchParams as Nothing, and the
            ' calls below are still tried with it.
            Try
                jobSearchParams = EFSAAUtil.CreateBackgroundJobSearchParameters()
            Catch e As Exception

            End Try

            ' The job count falls back through two older method names. If the last one throws, the
            ' exception reaches Main and no file is written.
            Try
                firstJobsTotal = coreClient.BackgroundJobManagement.GetJobsCount(jobSearchParams)
            Catch exArg As Exception
                Try
                    firstJobsTotal = coreClient.BackgroundJobManagement.GetAllJobsCount("All")
                Catch excmd As Exception
                    firstJobsTotal = coreClient.BackgroundJobManagement.GetGetAllJobsCount("All")
                End Try
            End Try

            firstJobs = Nothing
            ' Asks for page 1 of 500 jobs, with the per-core "All" variant as the fallback.
            Try
                firstJobs = coreClient.BackgroundJobManagement.GetJobsByPage("500", "1", jobSearchParams)
            Catch excmd As Exception
                firstJobs = coreClient.BackgroundJobManagement.GetCoreJobsByPage("All", "500", "1")
            End Try


            Console.WriteLine("Serializing information to RList...")

            ' Conversion runs while coreClient is still set, because agent and job converters may
            ' call it again.
            Dim rlist As New EFSRList()

            rlist.Add("sysinfo", ConvertSysinfo(coreSysInfo))
            rlist.Add("dashboardinfo", ConvertDashboardinfo(coreDashboardInfo))
            rlist.Add("failedserviceinfo", ConvertFailedServiceInfo(coreFailedServicesInfo))
            rlist.Add("statussummary", ConvertStatusSummary(coreStatusInfo))
            rlist.Add("firstalerts", ConvertFirstEvents(firstAlertsTotal, firstAlerts))
            rlist.Add("firstevents", ConvertFirstEvents(firstEventsTotal, firstEvents))
            rlist.Add("nightlyjobstatus", ConvertNightlyJobsStatus(coreNightlyJobStatus))
            rlist.Add("firstjobs", ConvertFirstJobs(firstJobsTotal, firstJobs))

            Console.WriteLine("Saving RList to disk...")
            ' Append False overwrites any existing file. Encoding.UTF8 makes the writer emit a
            ' byte order mark first.
            Dim rlistWriter As StreamWriter = New StreamWriter(filename, False, Encoding.UTF8)
            rlistWriter.Write(rlist.ToString())
            rlistWriter.Close()

            ' Cleared only after every converter that uses it has run.
            coreClient = Nothing

            Console.WriteLine("SUCCESS")
    End Sub

    ''' <summary>
    ''' The "efsinfo" entry is read from a local appliance file, not from the core.
    ''' </summary>
    Private Function ConvertSysinfo(sysinfo As Object) As Object
        Return New EFSRList() From {
            {"metadata", ConvertCoreMetadata(sysinfo.CoreMetadata)},
            {"settings", ConvertCoreSettings(sysinfo.CoreSettings)},
            {"efsinfo", CollectQUASARELInfo()}
        }
    End Function

    ''' <summary>
    ''' List-valued members go through ConvertAACollection without a size limit. Nothing entries are
    ''' skipped and the rest are numbered from "1".
    ''' </summary>
    Private Function ConvertCoreMetadata(metadata As Object) As Object
        Return New EFSRList() From {
            {"coreid", metadata.CoreId},
            {"version", metadata.Version},
            {"hostname", metadata.HostName},
            {"fullyqualifiedhostname", metadata.FullyQualifiedDomainName},
            {"osarchitecture", metadata.OSArchitecture},
            {"osversion", metadata.OSVersion},
            {"physicalmemory", metadata.PhysicalMemory},
            {"isec2instance", metadata.IsEc2Instance},
            {"cpus", ConvertAACollection(metadata.Processors, FuncConvertMetadataProcessor, False)},
            {"volumes", ConvertAACollection(metadata.Volumes, FuncConvertMetadataVolume, False)},
            {"ipaddresses", ConvertAACollection(metadata.IPAddresses, FuncConvertMetadataIPAddress, False)}
        }
    End Function
    Private Function ConvertMetadataProcessor(v As Object) As Object
        Return New EFSRList() From {
            {"architecture", v.Architecture},
            {"numberofcores", v.NumberOfCores}
        }
    End Function
    Private Function ConvertMetadataVolume(v As Object) As Object
        Return New EFSRList() From
        {
             {"deviceid", v.DeviceId},
             {"label", v.Label},
             {"displayname", v.DisplayName},
             {"serialnumber", v.SerialNumber},
             {"allocationunitsize", v.AllocationUnitSize},
             {"formattedcapacity", v.FormattedCapacity},
             {"usedcapacity", v.UsedCapacity},
             {"isboot", v.IsBoot},
             {"issimple", v.IsSimple},
             {"issystem", v.IsSystem}
            }
    End Function
    Private Function ConvertMetadataIPAddress(v As Object) As Object
        Return New EFSRList From
        {
            {"address", v.Address},
            {"addressfamily", v.AddressFamily}
        }
    End Function
    Private Function ConvertCoreSettings(settings As Object) As Object
        Return New EFSRList() From
        {
            {"displayname", settings.DisplayName},
            {"installpath", settings.InstallPath},
            {"clientconnectiontimeout", settings.ClientTimeoutSettings.ConnectionTimeout},
            {"clientreadwritetimeout", settings.ClientTimeoutSettings.ReadWriteTimeout}
        }
    End Function

    Private Function ConvertDashboardinfo(dashboardinfo As Object) As Object
        Return New EFSRList() From
        {
            {"agents", ConvertAACollection(dashboardinfo.Agents, FuncConvertDashboardInfoAgent, False)},
            {"repositories", ConvertAACollection(dashboardinfo.Repositories, FuncConvertDashboardInfoRepository, False)}
        }
    End Function

    ''' <summary>
    ''' The agent's basic fields are added first. A Try then gathers its alerts, events and jobs,
    ''' making extra client requests for each agent. If that fails, a warning is logged and the
    ''' entry keeps only the basic fields. agentId, the string form of v.Id, feeds the older calls
    ''' and the Guid built below.
    ''' </summary>
    Private Function ConvertDashboardInfoAgent(v As Object) As Object
        Dim retVal As New EFSRList
        Dim agentId As String
        agentId = v.Id.ToString()

        retVal.Add("id", v.Id)
        retVal.Add("hostname", v.HostName)
        retVal.Add("displayname", v.DisplayName)
        retVal.Add("agenttype", v.AgentType)
        retVal.Add("protecteddatabytes", v.ProtectedDataBytes)
        retVal.Add("recoverypointcount", v.RecoveryPointCount)
        retVal.Add("newestrecoverypoint", ConvertTimestamp(v.NewestRecoveryPointUtcCreateTimestamp))
        retVal.Add("oldestrecoverypoint", ConvertTimestamp(v.OldestRecoveryPointUtcCreateTimestamp))
        retVal.Add("repositoryname", v.RepositoryName)
        retVal.Add("repositorystatus", v.RepositoryStatus)

        Try
            Dim firstAlertsTotal As Integer = 0
            Dim firstAlerts As Object = Nothing
            Dim firstEventsTotal As Integer = 0
            Dim firstEvents As Object = Nothing
            Dim firstJobsTotal = 0
            Dim firstJobs As Object = Nothing

            ' The old API pages 100 alerts and 100 events per agent. The 6.0 path asks for 100
            ' alerts and 500 events, scoped by v.Id.
            If (EFSAAUtil.VersionLessThan(6, 0)) Then
                Console.WriteLine("Getting agent alerts [old method]")
                firstAlertsTotal = CInt(coreClient.EventsManagement.GetAgentAlertsCount(agentId))
                firstAlerts = coreClient.EventsManagement.GetAgentAlertsByPage(agentId, "100", "1")

                firstEventsTotal = CInt(coreClient.EventsManagement.GetAgentEventsCount(agentId))
                firstEvents = coreClient.EventsManagement.GetAgentEventsByPage(agentId, "100", "1")
            Else
                Console.WriteLine("Getting agent alerts [new method]")
                Try
                    Dim sp As Object
                    sp = EFSAAUtil.CreateEventSearchParameters(v.Id, True)

                    firstAlertsTotal = CInt(coreClient.EventsManagement.GetEventsCount(sp))
                    firstAlerts = coreClient.EventsManagement.GetEventsByPage("100", "1", sp)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                    Console.WriteLine(ex.StackTrace)
                End Try

                Try
                    Dim sp As Object
                    sp = EFSAAUtil.CreateEventSearchParameters(v.Id, False)

                    firstEventsTotal = CInt(coreClient.EventsManagement.GetEventsCount(sp))
                    firstEvents = coreClient.EventsManagement.GetEventsByPage("500", "1", sp)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End If

            ' Jobs are first filtered through search parameters whose AgentIds holds this agent's
            ' Guid. If any step throws, the older per-agent calls with "All" are used instead, and
            ' their failure ends the outer Try.
            Try
                Dim agentIds As Object

                agentIds = EFSAAUtil.CreateAgentIdsCollection()
                agentIds.Add(New Guid(agentId))

                Dim jobSearchParams As Object

                jobSearchParams = EFSAAUtil.CreateBackgroundJobSearchParameters()
                jobSearchParams.AgentIds = agentIds
                firstJobsTotal = CInt(coreClient.BackgroundJobManagement.GetJobsCount(jobSearchParams))
                firstJobs = coreClient.BackgroundJobManagement.GetJobsByPage("100", "1", jobSearchParams)
            Catch e As Exception
                firstJobsTotal = CInt(coreClient.BackgroundJobManagement.GetAllJobsForAgentCount(agentId, "All"))
                firstJobs = coreClient.BackgroundJobManagement.GetJobsForAgentByPage(agentId, "All", "100", "1")
            End Try

            retVal.Add("firstalerts", ConvertFirstEvents(firstAlertsTotal, firstAlerts))
            retVal.Add("firstevents", ConvertFirstEvents(firstEventsTotal, firstEvents))

            retVal.Add("firstjobs", ConvertFirstJobs(firstJobsTotal, firstJobs))
        Catch e As Exception
            Console.WriteLine("WARNING: Failed to get alert/event/job data for agent " + agentId + ": " + e.ToString())
        End Try

        Return retVal
    End Function

    Private Function ConvertDashboardInfoRepository(v As Object) As Object
        Return New EFSRList() From
        {
            {"id", v.Id},
            {"name", v.Name},
            {"status", v.Status},
            {"agentcount", v.AgentCount},
            {"bytesfree", v.BytesFree},
            {"bytesused", v.BytesUsed},
            {"protecteddatabytes", v.ProtectedDataBytes},
            {"recoverypointcount", v.RecoveryPointCount},
            {"compressionratio", v.CompressionRatio}
        }
    End Function

    ''' <summary>
    ''' Joins the failed service names with ", ": names "A" and "B" give "A, B", and no names give
    ''' "". The late-bound enumerator must be an IEnumerator(Of String), otherwise the assignment
    ''' throws.
    ''' </summary>
    Private Function ConvertFailedServiceInfo(fsi As Object) As Object
        Dim en As IEnumerator(Of String) = fsi.ServicesFailedToInitialize.GetEnumerator()
        Dim result As String = ""
        While en.MoveNext()
            If (result.Length > 0) Then
                result = result & ", "
            End If
            result = result & en.Current.ToString()
        End While
        Return New EFSRList() From
        {
            {"failedservices", result}
        }
    End Function

    ''' <summary>
    ''' The four parts share overallMessage and overallStatus by reference and update them in this
    ''' order: agents, jobs, repositories, transfers. If jobs report Warning "slow" and repositories
    ''' report Error "full", the overall entry has message "slow; full" and status Error.
    ''' </summary>
    Private Function ConvertStatusSummary(statussummary As Object) As Object
        Dim retVal As New EFSRList
        Dim overallMessage As String = ""
        Dim overallStatus As String = "Ok"

        retVal.Add("agentsstatus", ConvertStatusSummaryInfo(statussummary.AgentsStatus, overallMessage, overallStatus))
        retVal.Add("jobsstatus", ConvertStatusSummaryInfo(statussummary.JobsStatus, overallMessage, overallStatus))
        retVal.Add("repositoriesstatus", ConvertStatusSummaryInfo(statussummary.RepositoriesStatus, overallMessage, overallStatus))
        retVal.Add("transfersstatus", ConvertStatusSummaryInfo(statussummary.TransfersStatus, overallMessage, overallStatus))

        Dim overall As EFSRList = New EFSRList()
        overall.Add("message", overallMessage)
        overall.Add("status", overallStatus)

        retVal.Add("overallstatus", overall)

        Return retVal
    End Function

    Private Function ConvertStatusSummaryInfo(statusinfo As Object, ByRef overallMessage As String, ByRef overallStatus As String) As Object
        Dim retVal As New EFSRList

        retVal.Add("message", statusinfo.Message)
        retVal.Add("status", statusinfo.Status)

        ' The separator is added between non-empty messages only. Messages "A" then "B" give
        ' "A; B".
        If (statusinfo.Message IsNot Nothing) AndAlso (statusinfo.Message.Length > 0) AndAlso (overallMessage.Length > 0) Then
            overallMessage = overallMessage & "; "
        End If
        overallMessage = overallMessage + statusinfo.Message
        overallStatus = UpdateOverallStatus(overallStatus, CStr(statusinfo.Status))

        Return retVal
    End Function

    ''' <summary>
    ''' The status only rises. Error always wins, Warning replaces only Ok, and any other value
    ''' leaves the status unchanged. Ok then Warning gives Warning, Warning then Ok stays Warning,
    ''' and Error then Warning stays Error.
    ''' </summary>
    Private Function UpdateOverallStatus(overallStatus As String, testStatus As String) As Object
        Dim retVal As String = overallStatus

        If (testStatus.Equals("Error")) Then
            retVal = "Error"
        ElseIf (testStatus.Equals("Warning")) AndAlso (overallStatus.Equals("Ok")) Then
            retVal = "Warning"
        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Used for both alerts and events. The list is size-limited, and a Nothing collection gives an
    ''' empty list.
    ''' </summary>
    Private Function ConvertFirstEvents(totalalerts As Object, firstalerts As Object) As Object
        Return New EFSRList() From
        {
            {"totalcount", totalalerts},
            {"events", ConvertAACollection(firstalerts, FuncConvertEventInfo, True)}
        }
    End Function

    ''' <summary>
    ''' From 6.0 the error details sit under EventDetailsInfo, so the version decides where they are
    ''' read.
    ''' </summary>
    Private Function ConvertEventInfo(v As Object) As Object
        Dim retval = New EFSRList()

        retval.Add("id", v.Id)
        retval.Add("level", v.Level)
        retval.Add("message", v.Message)
        retval.Add("repeatcount", v.RepeatCount)
        retval.Add("timestamp", ConvertTimestamp(v.UtcTimestamp))


        If (EFSAAUtil.VersionLessThan(6, 0)) Then
            retval.Add("errordetails", ConvertErrorDetails(v.ErrorDetails))
        Else
            retval.Add("errordetails", ConvertErrorDetails(v.EventDetailsInfo.ErrorDetails))
        End If

        Return retval
    End Function

    ''' <summary>
    ''' A null input gives an empty list rather than Nothing, so the "errordetails" and
    ''' "serverexception" keys always hold lists.
    ''' </summary>
    Private Function ConvertErrorDetails(errordetails As Object) As Object
        Dim retVal As New EFSRList()

        If (errordetails IsNot Nothing) Then
            retVal.Add("type", errordetails.Type)
            retVal.Add("message", errordetails.Message)
            retVal.Add("detail", errordetails.Detail)
            retVal.Add("stacktrace", errordetails.StackTrace)
            retVal.Add("serverexception", ConvertServerException(errordetails.ServerException))
        End If

        Return retVal
    End Function

    Private Function ConvertServerException(se As Object) As Object
        Dim retVal As New EFSRList()

        If (se IsNot Nothing) Then
            retVal.Add("message", se.Message)
            retVal.Add("detail", se.Detail)
            retVal.Add("type", se.Type)
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Detail fields are read only for core versions up to 5.2. Later versions, or a failed read,
    ''' give an empty list.
    ''' </summary>
    Private Function ConvertNightlyJobsStatus(nightlyjobsstatus As Object) As Object
        Dim retVal As New EFSRList

        If (EFSAAUtil.VersionLessThanOrEqual(5, 2)) Then
            Try
                retVal.Add("inprogress", nightlyjobsstatus.AreNightlyJobsInProgress)
                retVal.Add("currentjobname", nightlyjobsstatus.CurrentNightlyJobName)
            Catch e As Exception
                Console.WriteLine("WARNING: Failed to get nightly job status detailed status: " + e.ToString())
            End Try
        End If

        Return retVal
    End Function

    Private Function ConvertFirstJobs(totaljobs As Object, corejobs As Object) As Object
        Return New EFSRList() From
        {
            {"totaljobs", totaljobs},
            {"jobs", ConvertAACollection(corejobs, FuncConvertBackgroundJob, True)}
        }
    End Function

    ''' <summary>
    ''' Reading EstimatedTimeRemaining tests whether v carries the extended fields. If the read
    ''' throws, the full job is fetched by id and replaces v; if that fetch also fails, the original
    ''' v is kept. The basic fields must be readable, while the extended block has its own Try, so a
    ''' failure there keeps earlier entries and logs a warning.
    ''' </summary>
    Private Function ConvertBackgroundJob(v As Object) As Object
        Dim retVal As New EFSRList
        Dim jobId As String
        jobId = v.Id.ToString

        Try
            Dim eta = v.EstimatedTimeRemaining
        Catch e As Exception
            Try
                v = coreClient.BackgroundJobManagement.GetJob(jobId)
            Catch e2 As Exception
                Console.WriteLine("WARNING: Failed to get extended job info for " + jobId + ": " + e2.ToString())
            End Try
        End Try

        retVal.Add("id", v.Id)
        retVal.Add("starttime", ConvertTimestamp(v.StartTime))
        retVal.Add("endtime", ConvertTimestamp(v.EndTime))
        retVal.Add("workunit", v.WorkUnit)
        retVal.Add("totalwork", v.TotalWork)
        retVal.Add("progress", v.Progress)
        retVal.Add("summary", v.Summary)
        retVal.Add("status", v.Status)
        Try
            retVal.Add("jobclassname", v.JobClassName)
            retVal.Add("eta", ConvertTimespan(v.EstimatedTimeRemaining))
            retVal.Add("rate", v.Rate)
            retVal.Add("phase", v.Phase)
            ' "detailedstatus" is always an empty list.
            retVal.Add("detailedstatus", New EFSRList())
            retVal.Add("request", ConvertBackgroundJobRequest(v.JobClassName, v.Request))
            retVal.Add("isexpired", v.IsExpired)
            retVal.Add("initiatingaccount", v.InitiatingAccount)
            retVal.Add("cancelingaccount", v.CancelingAccount)
            ' Child jobs are converted recursively without the size limit.
            retVal.Add("childjobs", ConvertAACollection(v.ChildJobsInfo, FuncConvertBackgroundJob, False))
        Catch e As Exception
            Console.WriteLine("WARNING: Failed to get detailed background job info for job " + jobId + ": " + e.ToString())
        End Try

        Return retVal
    End Function

    Private Function ConvertAgentIdsEntry(v As Object) As Object
        Return v.ToString()
    End Function

    ''' <summary>
    ''' A request with an AgentIds collection yields the full list plus its first entry, or "" when
    ''' the list is empty. A request without that member throws MissingMemberException and falls
    ''' back to the single AgentId. A Nothing request gives an empty list.
    ''' </summary>
    Private Function ConvertBackgroundJobRequest(jobClassName As String, v As Object) As Object
        Dim retVal As New EFSRList

        If (v IsNot Nothing) Then
            Try
                retVal.Add("agentids", ConvertAACollection(v.AgentIds, FuncConvertAgentIdsEntry, False))
                If (v.AgentIds.Count > 0) Then
                    retVal.Add("agentid", v.AgentIds(0))
                Else
                    retVal.Add("agentid", "")
                End If
            Catch e As MissingMemberException
                retVal.Add("agentid", v.AgentId)
            End Try
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reads appliance settings from a fixed INI file. A missing file gives an empty list, and any
    ''' exception leaves whatever entries were already added.
    ''' </summary>
    Private Function CollectQUASARELInfo() As Object
        Dim retVal As New EFSRList()

        Try
            Dim ini = "C:\Appliance\AA-CORE-VM.txt"

            If File.Exists(ini) Then
                ' The buffer is 1001 spaces and the API is told 1000. The API writes the value and
                ' a terminating nul over the start, leaving spaces after them. Trim first removes
                ' those spaces, then Trim(Chr(0)) removes the nul; in the reverse order the nul
                ' would stay, hidden behind the spaces. A missing key gives "".
                Dim temp = Space(1001)

                GetPrivateProfileString("AppAssure5", "BaseUrl", "", temp,
                                                    1000, ini)
                temp = temp.Trim()
                temp = temp.Trim(Chr(0))
                retVal.Add("baseurl", temp)

                Dim billableVolumes = Space(1001)

                GetPrivateProfileString("AppAssure5", "BillableVolumes", "", billableVolumes, 1000,
                                                     ini)
                billableVolumes = billableVolumes.Trim()
                billableVolumes = billableVolumes.Trim(Chr(0))

                retVal.Add("billablevolumes", billableVolumes)

                Dim billableTotal As Double = 0
                Dim billableUsed As Double = 0

                ' The billable list is split on apostrophes. Pieces of up to three characters,
                ' such as "C:\", are treated as drives named by their first letter.
                For Each s As String In billableVolumes.Split("'"c)
                    Dim thisVol As String = s.Trim

                    If thisVol.Length <= 3 Then
                        Dim driveInfo As New DriveInfo(thisVol.Substring(0, 1))
                        ' Byte counts are divided by 1024^3 to give GiB as a Double: a
                        ' 536870912000-byte drive counts as 500.
                        Dim thisTotal As Double = driveInfo.TotalSize / (1024 * 1024 * 1024)
                        Dim thisUsed As Double = (driveInfo.TotalSize - driveInfo.AvailableFreeSpace) / (1024 * 1024 * 1024)
                        billableTotal = billableTotal + thisTotal
                        billableUsed = billableUsed + thisUsed
                    End If
                Next

                ' The totals across all drives are rounded up: 499.2 and 120.01 become 500 and
                ' 121.
                retVal.Add("billableallocatedgb", Math.Ceiling(billableTotal))
                retVal.Add("billableusedgb", Math.Ceiling(billableUsed))
            End If
        Catch

        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Formats as year-month-day with 24-hour time and no zone marker.
    ''' </summary>
    Private Function ConvertTimestamp(ts As Date) As String
        Return String.Format("{0:yyyy-MM-dd HH:mm:ss}", ts)
    End Function
    ''' <summary>
    ''' Gives total seconds, including any fraction, as text: 1 minute 30 seconds becomes "90".
    ''' </summary>
    Private Function ConvertTimespan(ts As TimeSpan) As String
        Return ts.TotalSeconds.ToString()
    End Function

    ''' <summary>
    ''' Walks a VB Collection, skipping Nothing entries and numbering the kept ones "1", "2" and so
    ''' on, so the keys stay consecutive.
    ''' </summary>
    Private Function ConvertCollection(c As Collection, f As DelegateConvertCollectionValue) As Object
        Dim retVal As New EFSRList()

        If Not c Is Nothing Then
            Dim en As System.Collections.IEnumerator = c.GetEnumerator()
            Dim index As Integer = 0
            While en.MoveNext()
                If (en.Current IsNot Nothing) Then
                    index = index + 1
                    retVal.Add(index.ToString(), f(en.Current))
                End If
            End While
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Indexes the late-bound collection from 0 to Count()-1 and skips Nothing entries, so items a,
    ''' Nothing, b become keys "1" and "2". With limitMaxSize, the ToString lengths of added entries
    ''' are summed. The entry that pushes the sum past the limit is still kept, and the loop stops
    ''' after it.
    ''' </summary>
    Private Function ConvertAACollection(c As Object, f As DelegateConvertCollectionValue, limitMaxSize As Boolean) As Object
        Dim retVal As New EFSRList()
        ' 3 * 1024 * 1024 = 3,145,728 characters.
        Const JSON_MAX_SIZE As Integer = 3 * 1024 * 1024
        Dim overflow As Integer = 0

        If c IsNot Nothing Then
            Dim i As Integer = -1
            Dim index As Integer = 0
            While i < c.Count() - 1
                i = i + 1
                If (c(i) Is Nothing) Then
                    Continue While
                End If

                index = index + 1
                Dim entry = f(c(i))
                retVal.Add(index.ToString(), entry)
                If limitMaxSize Then
                    Dim len As Integer
                    len = entry.ToString().Length()
                    overflow = overflow + len
                    If (overflow > JSON_MAX_SIZE) Then
                        Exit While
                    End If
                End If
            End While
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Shared signature for every converter: one element in, one converted value out.
    ''' </summary>
    Private Delegate Function DelegateConvertCollectionValue(v As Object) As Object

End Module
