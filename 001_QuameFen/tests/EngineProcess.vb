Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Runs the engine stand-in (stubs/FENREVELService, net10.0) as a child process on a free loopback
''' port for a test class (or a single test), and ends it afterwards.
''' </summary>
Public Class EngineProcess
    Implements IDisposable

    Private ReadOnly m_Process As Process

    Public ReadOnly Property Port As Integer

    Public Sub New()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()

        Dim dotnet As String = Environment.GetEnvironmentVariable("DOTNET_HOST_PATH")
        If String.IsNullOrEmpty(dotnet) Then dotnet = "dotnet"
        Dim start As New ProcessStartInfo(dotnet, """" & EngineDll() & """ --port " & Port & " --version 311") With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True}
        m_Process = Process.Start(start)

        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        Do
            Try
                Using probe As New TcpClient()
                    probe.Connect(IPAddress.Loopback, Port)
                    Return
                End Using
            Catch ex As SocketException
                If m_Process.HasExited OrElse DateTime.Now > deadline Then
                    Throw New InvalidOperationException("The engine stand-in did not start on port " & Port)
                End If
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>The stand-in's dll (from the test assembly's own folder, not its shadow copy): next to the test's output under an artifacts path, else in stubs/FENREVELService/bin.</summary>
    Private Shared Function EngineDll() As String
        Dim here As String = Path.GetDirectoryName(New Uri(GetType(EngineProcess).Assembly.CodeBase).LocalPath)
        Dim candidates As New List(Of String) From {
            Path.Combine(here, "..", "..", "FENREVELService", Path.GetFileName(here), "FENREVELService.dll")}
        Dim root As String = RepositoryRoot(here)
        For Each buildConfiguration In {Path.GetFileName(Path.GetDirectoryName(here)), "Debug", "Release"}
            candidates.Add(Path.Combine(root, "stubs", "FENREVELService", "bin", buildConfiguration, "net10.0", "FENREVELService.dll"))
        Next
        For Each candidate In candidates
            If File.Exists(candidate) Then Return Path.GetFullPath(candidate)
        Next
        Throw New FileNotFoundException("Engine stand-in not built: " & String.Join(", ", candidates))
    End Function

    ''' <summary>The folder holding All.sln above the test assembly, else the one recorded at build time.</summary>
    Private Shared Function RepositoryRoot(start As String) As String
        Dim folder As String = start
        Do While folder IsNot Nothing
            If File.Exists(Path.Combine(folder, "All.sln")) Then Return folder
            folder = Path.GetDirectoryName(folder)
        Loop
        For Each meta As AssemblyMetadataAttribute In GetType(EngineProcess).Assembly.GetCustomAttributes(GetType(AssemblyMetadataAttribute), False)
            If meta.Key = "RepositoryRoot" Then Return meta.Value
        Next
        Return start
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not m_Process.HasExited Then m_Process.Kill()
            m_Process.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        m_Process.Dispose()
    End Sub
End Class
