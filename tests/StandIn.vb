Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in for the tests on a free port of this machine, with a data folder
''' of its own, and points the library's setting and Mono's NTLM user file at it.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "si-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim ntlm As String = Path.Combine(Folder, "ntlm_user_file")
        File.WriteAllText(ntlm, "LOCAL:" & Environment.UserName & ":password" & vbLf)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", ntlm)
        Environment.SetEnvironmentVariable("SMARTINSTALLER_SQLSERVER", "127.0.0.1," & port)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & " """ & Folder & """") With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        server.Kill()
        server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

<CollectionDefinition("stand-in")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class
