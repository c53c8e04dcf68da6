Imports System.Net
Imports System.Net.Sockets
Imports QuameFen.WelreZoLicenseService

''' <summary>The program's licence web-service client against the licence stand-in, which refuses everything.</summary>
Public Class LicenseServiceTests

    Public Sub New()
        MonoPresentationFramework.Ensure()
    End Sub

    <Fact>
    Public Sub LicenceServiceRefusalGrantsNoLicence()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim server As New Global.LicenseService.LicenseServer(port)
        server.Start()
        Try
            Dim service As New Service1 With {.Url = server.Url}
            ' Read as the licence page reads it: [0] licences purchased, [1] status.
            Dim result As Object() = service.GetLicenseWithCode("SN-TEST", "LICENSE_PRODUCT_KEY", "CODE")
            Assert.NotEqual("Success", result(1).ToString)
            Assert.Equal(0, CInt(result(0)))
            ' Maintenance: [1] status, the date follows only on "Success".
            Assert.NotEqual("Success", service.GetMaintenanceDate("CODE", "YOUR_AUTH_CODE")(1).ToString)
        Finally
            server.Stop()
        End Try
    End Sub
End Class
