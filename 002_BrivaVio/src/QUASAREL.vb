Imports System.IO

Namespace QUASAREL

    ''' <summary>
    ''' Process exit codes for the runs that end before any output is written.
    ''' </summary>
    Public Enum QUASARELReturnCodes
        BAD_ARGS = 1
        BAD_AUTH = 2
    End Enum

    ''' <summary>
    ''' Finds the Core's client API in its install folder and creates its objects by type name,
    ''' so that the runtime asks the AssemblyResolve handler to load them from that folder.
    ''' </summary>
    Public Class EFSAAUtil
        Friend Const CLIENT_ASSEMBLY As String = "CoreClient"
        Friend Const API_NAMESPACE As String = "CoreApi."

        Private Shared clientAssemblyPath As String

        ''' <summary>
        ''' Returns the full path of the folder that holds the client assembly.
        ''' </summary>
        Public Shared Function Initialize(aaPath As String) As String
            Dim folder As String = Path.GetFullPath(aaPath)
            Dim assemblyPath As String = Path.Combine(folder, CLIENT_ASSEMBLY & ".dll")
            If Not File.Exists(assemblyPath) Then
                Throw New FileNotFoundException("Core client API " & CLIENT_ASSEMBLY & ".dll not found in " & folder, assemblyPath)
            End If
            clientAssemblyPath = assemblyPath
            Return folder
        End Function

        Public Shared Function Version() As Version
            Return System.Reflection.AssemblyName.GetAssemblyName(clientAssemblyPath).Version
        End Function

        Public Shared Function VersionLessThan(major As Integer, minor As Integer) As Boolean
            Return MajorMinor() < New Version(major, minor)
        End Function

        Public Shared Function VersionLessThanOrEqual(major As Integer, minor As Integer) As Boolean
            Return MajorMinor() <= New Version(major, minor)
        End Function

        Private Shared Function MajorMinor() As Version
            Dim v As Version = Version()
            Return New Version(v.Major, v.Minor)
        End Function

        Private Shared Function CreateApiObject(typeName As String) As Object
            Return Activator.CreateInstance(Type.GetType(API_NAMESPACE & typeName & ", " & CLIENT_ASSEMBLY, True))
        End Function

        ''' <summary>
        ''' Search parameters for the events of one core or agent: alerts when alerts is True,
        ''' other events when it is False.
        ''' </summary>
        Public Shared Function CreateEventSearchParameters(id As Object, alerts As Boolean) As Object
            Dim sp As Object = CreateApiObject("EventSearchParameters")
            sp.Id = id
            sp.Alerts = alerts
            Return sp
        End Function

        Public Shared Function CreateBackgroundJobSearchParameters() As Object
            Return CreateApiObject("BackgroundJobSearchParameters")
        End Function

        Public Shared Function CreateAgentIdsCollection() As Object
            Return CreateApiObject("AgentIdsCollection")
        End Function

        ''' <summary>
        ''' Flushes and closes the trace listeners that the Core API logs through.
        ''' </summary>
        Public Shared Sub ShutdownLogger()
            Trace.Close()
        End Sub

        ''' <summary>
        ''' Ends the process after a short grace period, so that threads left behind by the Core
        ''' API can't keep it running.
        ''' </summary>
        Public Shared Sub CreateAppExitThread()
            Dim exitThread As New Threading.Thread(Sub()
                                                       Threading.Thread.Sleep(2000)
                                                       Environment.Exit(Environment.ExitCode)
                                                   End Sub)
            exitThread.IsBackground = True
            exitThread.Start()
        End Sub
    End Class

    Public Class EFSAACOREUtil
        Private Shared coreClientType As Type

        Public Shared Sub Initialize()
            coreClientType = Type.GetType(EFSAAUtil.API_NAMESPACE & "CoreClient, " & EFSAAUtil.CLIENT_ASSEMBLY, True)
        End Sub

        Public Shared Function GetCoreClient() As Object
            Return Activator.CreateInstance(coreClientType)
        End Function
    End Class

End Namespace
