' Stand-in for the backup Core service and its client API, which can't be had here. It serves one
' API generation, 6.x, and only the members that BrivaVio calls on that generation's path. Every
' answer comes from core-state.xml in the folder that holds this assembly.
Imports System.IO
Imports System.Xml.Serialization

Public Class CoreClient
    Public ReadOnly Property StatusSummaryManagement As StatusSummaryManagement
    Public ReadOnly Property NightlyJobsManagement As New NightlyJobsManagement()
    Public ReadOnly Property EventsManagement As EventsManagement
    Public ReadOnly Property BackgroundJobManagement As BackgroundJobManagement

    Public Sub New()
        Dim stateFile As String = Path.Combine(Path.GetDirectoryName(GetType(CoreClient).Assembly.Location), "core-state.xml")
        Dim state As CoreState
        Using reader As New StreamReader(stateFile)
            state = CType(New XmlSerializer(GetType(CoreState)).Deserialize(reader), CoreState)
        End Using
        StatusSummaryManagement = New StatusSummaryManagement(state)
        EventsManagement = New EventsManagement(state.Events)
        BackgroundJobManagement = New BackgroundJobManagement(state.Jobs)
    End Sub

    ''' <summary>
    ''' Page size, then page number counted from 1, both as strings.
    ''' </summary>
    Friend Shared Function Page(Of T)(items As IEnumerable(Of T), pageSize As String, pageNumber As String) As List(Of T)
        Return items.Skip((CInt(pageNumber) - 1) * CInt(pageSize)).Take(CInt(pageSize)).ToList()
    End Function
End Class

Public Class StatusSummaryManagement
    Private ReadOnly state As CoreState

    Friend Sub New(state As CoreState)
        Me.state = state
    End Sub

    Public Function GetCoreSystemInfo() As CoreSystemInfo
        Return state.SystemInfo
    End Function

    Public Function GetDashboardInfo() As DashboardInfo
        Return state.Dashboard
    End Function

    Public Function GetFailedServicesInfo() As FailedServicesInfo
        Return state.FailedServices
    End Function

    Public Function GetStatusSummary() As StatusSummary
        Return state.StatusSummary
    End Function
End Class

''' <summary>
''' From 6.0 on the nightly job status carries no detail that BrivaVio reads.
''' </summary>
Public Class NightlyJobsManagement
    Public Function GetNightlyJobsStatus() As NightlyJobsStatus
        Return New NightlyJobsStatus()
    End Function
End Class

Public Class NightlyJobsStatus
End Class

Public Class EventsManagement
    Private ReadOnly events As List(Of EventInfo)

    Friend Sub New(events As List(Of EventInfo))
        Me.events = events
    End Sub

    Private Function Search(sp As EventSearchParameters) As IEnumerable(Of EventInfo)
        Return events.Where(Function(e) e.OwnerId = sp.Id AndAlso e.IsAlert = sp.Alerts)
    End Function

    Public Function GetEventsCount(sp As EventSearchParameters) As Integer
        Return Search(sp).Count()
    End Function

    Public Function GetEventsByPage(pageSize As String, pageNumber As String, sp As EventSearchParameters) As List(Of EventInfo)
        Return CoreClient.Page(Search(sp), pageSize, pageNumber)
    End Function
End Class

Public Class BackgroundJobManagement
    Private ReadOnly jobs As List(Of BackgroundJobInfo)

    Friend Sub New(jobs As List(Of BackgroundJobInfo))
        Me.jobs = jobs
    End Sub

    ''' <summary>
    ''' All jobs when no agent ids are given, else the jobs whose request names one of them.
    ''' </summary>
    Private Function Search(sp As BackgroundJobSearchParameters) As IEnumerable(Of BackgroundJobInfo)
        If sp Is Nothing OrElse sp.AgentIds Is Nothing Then
            Return jobs
        End If
        Return jobs.Where(Function(j) j.Request IsNot Nothing AndAlso j.Request.AgentIds.Intersect(sp.AgentIds).Any())
    End Function

    Public Function GetJobsCount(sp As BackgroundJobSearchParameters) As Integer
        Return Search(sp).Count()
    End Function

    Public Function GetJobsByPage(pageSize As String, pageNumber As String, sp As BackgroundJobSearchParameters) As List(Of BackgroundJobInfo)
        Return CoreClient.Page(Search(sp), pageSize, pageNumber)
    End Function
End Class

Public Class EventSearchParameters
    Public Property Id As Guid
    Public Property Alerts As Boolean
End Class

Public Class BackgroundJobSearchParameters
    Public Property AgentIds As AgentIdsCollection
End Class

Public Class AgentIdsCollection
    Inherits List(Of Guid)
End Class

' The state file's shape: what the Core would report.
Public Class CoreState
    Public Property SystemInfo As CoreSystemInfo
    Public Property Dashboard As DashboardInfo
    Public Property FailedServices As FailedServicesInfo
    Public Property StatusSummary As StatusSummary
    Public Property Events As New List(Of EventInfo)
    Public Property Jobs As New List(Of BackgroundJobInfo)
End Class

Public Class CoreSystemInfo
    Public Property CoreMetadata As CoreMetadata
    Public Property CoreSettings As CoreSettings
End Class

Public Class CoreMetadata
    Public Property CoreId As Guid
    Public Property Version As String
    Public Property HostName As String
    Public Property FullyQualifiedDomainName As String
    Public Property OSArchitecture As String
    Public Property OSVersion As String
    Public Property PhysicalMemory As Long
    Public Property IsEc2Instance As Boolean
    Public Property Processors As New List(Of ProcessorInfo)
    Public Property Volumes As New List(Of VolumeInfo)
    Public Property IPAddresses As New List(Of IPAddressInfo)
End Class

Public Class ProcessorInfo
    Public Property Architecture As String
    Public Property NumberOfCores As Integer
End Class

Public Class VolumeInfo
    Public Property DeviceId As String
    Public Property Label As String
    Public Property DisplayName As String
    Public Property SerialNumber As String
    Public Property AllocationUnitSize As Long
    Public Property FormattedCapacity As Long
    Public Property UsedCapacity As Long
    Public Property IsBoot As Boolean
    Public Property IsSimple As Boolean
    Public Property IsSystem As Boolean
End Class

Public Class IPAddressInfo
    Public Property Address As String
    Public Property AddressFamily As String
End Class

Public Class CoreSettings
    Public Property DisplayName As String
    Public Property InstallPath As String
    Public Property ClientTimeoutSettings As ClientTimeoutSettings
End Class

Public Class ClientTimeoutSettings
    Public Property ConnectionTimeout As String
    Public Property ReadWriteTimeout As String
End Class

Public Class DashboardInfo
    Public Property Agents As New List(Of AgentInfo)
    Public Property Repositories As New List(Of RepositoryInfo)
End Class

Public Class AgentInfo
    Public Property Id As Guid
    Public Property HostName As String
    Public Property DisplayName As String
    Public Property AgentType As String
    Public Property ProtectedDataBytes As Long
    Public Property RecoveryPointCount As Integer
    Public Property NewestRecoveryPointUtcCreateTimestamp As Date
    Public Property OldestRecoveryPointUtcCreateTimestamp As Date
    Public Property RepositoryName As String
    Public Property RepositoryStatus As String
End Class

Public Class RepositoryInfo
    Public Property Id As Guid
    Public Property Name As String
    Public Property Status As String
    Public Property AgentCount As Integer
    Public Property BytesFree As Long
    Public Property BytesUsed As Long
    Public Property ProtectedDataBytes As Long
    Public Property RecoveryPointCount As Integer
    Public Property CompressionRatio As Integer
End Class

Public Class FailedServicesInfo
    Public Property ServicesFailedToInitialize As New List(Of String)
End Class

Public Class StatusSummary
    Public Property AgentsStatus As StatusInfo
    Public Property JobsStatus As StatusInfo
    Public Property RepositoriesStatus As StatusInfo
    Public Property TransfersStatus As StatusInfo
End Class

Public Class StatusInfo
    Public Property Message As String
    Public Property Status As String
End Class

Public Class EventInfo
    ''' <summary>The core or agent that the event belongs to.</summary>
    Public Property OwnerId As Guid
    Public Property IsAlert As Boolean
    Public Property Id As Long
    Public Property Level As String
    Public Property Message As String
    Public Property RepeatCount As Integer
    Public Property UtcTimestamp As Date
    Public Property EventDetailsInfo As New EventDetailsInfo()
End Class

Public Class EventDetailsInfo
    Public Property ErrorDetails As ErrorDetails
End Class

Public Class ErrorDetails
    Public Property Type As String
    Public Property Message As String
    Public Property Detail As String
    Public Property StackTrace As String
    Public Property ServerException As ServerException
End Class

Public Class ServerException
    Public Property Message As String
    Public Property Detail As String
    Public Property Type As String
End Class

Public Class BackgroundJobInfo
    Public Property Id As Guid
    Public Property StartTime As Date
    Public Property EndTime As Date
    Public Property WorkUnit As String
    Public Property TotalWork As Long
    Public Property Progress As Long
    Public Property Summary As String
    Public Property Status As String
    Public Property JobClassName As String
    Public Property EstimatedSecondsRemaining As Double
    Public Property Rate As String
    Public Property Phase As String
    Public Property Request As JobRequest
    Public Property IsExpired As Boolean
    Public Property InitiatingAccount As String
    Public Property CancelingAccount As String
    Public Property ChildJobsInfo As New List(Of BackgroundJobInfo)

    Public ReadOnly Property EstimatedTimeRemaining As TimeSpan
        Get
            Return TimeSpan.FromSeconds(EstimatedSecondsRemaining)
        End Get
    End Property
End Class

Public Class JobRequest
    Public Property AgentIds As New AgentIdsCollection()
End Class
