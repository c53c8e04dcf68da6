Imports System.IO
Imports QuameFen.OASTCP

''' <summary>The program's transport, OASTCP.OASTCPClient, against the engine stand-in run as a child process.</summary>
Public Class OASTCPClientTests
    Implements IClassFixture(Of EngineProcess)

    Private Const KeyPhrase As String = "ENCRYPTION_KEY_PLACEHOLDER"
    ''' <summary>
    ''' Tests that only read the version share this class fixture's engine; tests that define users
    ''' start their own EngineProcess, so each begins on a fresh engine and their users never reach
    ''' another test.
    ''' </summary>
    Private ReadOnly m_Engine As EngineProcess

    Public Sub New(engine As EngineProcess)
        ' Runs first, so the resolver is in place before any test body reaches one of the
        ' program's classes.
        MonoPresentationFramework.Ensure()
        m_Engine = engine
    End Sub

    Private Shared Function Connect(port As Integer) As OASTCPClient
        Dim client As New OASTCPClient
        client.Connect("localhost", port)
        Return client
    End Function

    ''' <summary>One FENREVELPacket through SecureFENREVELProtobuf, the way the program's pages send it.</summary>
    Private Shared Function Send(client As OASTCPClient, command As Short, data As Byte(), user As String, encryptedPassword As String) As Byte()
        Dim ms As New MemoryStream
        ' Version 1 and LDCMode 0 are the same for every packet; CommandNumber selects the engine
        ' operation and DataAsBytes carries its already serialized body, or Nothing for command
        ' 319.
        ProtoBuf.Serializer.Serialize(ms, New FENREVELPacket With {.Version = 1, .LDCMode = 0, .CommandNumber = command, .DataAsBytes = data})
        Return client.SecureFENREVELProtobuf(ms.ToArray, user, encryptedPassword, False)
    End Function

    Private Shared Function GetVersion(client As OASTCPClient, user As String, encryptedPassword As String) As Response_GetVersion_6
        Dim hello As New MemoryStream
        ' The body of command 300 is just the integer 6 serialized on its own, and the reply is
        ' read as Response_GetVersion_6.
        ProtoBuf.Serializer.Serialize(hello, 6)
        Dim reply As Byte() = Send(client, 300, hello.ToArray, user, encryptedPassword)
        Return ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New MemoryStream(reply))
    End Function

    ''' <summary>Users CSV import as the users page (PropertyForm.UsersCSVAndDelete.vb) sends it to a local engine at 311 or later: command 1147, ConfigPack'ed.</summary>
    Private Shared Function ImportUsers(client As OASTCPClient, user As String, encryptedPassword As String, ParamArray lines As String()) As String()
        Dim body As New MemoryStream
        ProtoBuf.Serializer.Serialize(body, New Ver_User_Pass_Strings With {.Version = 1, .StringValues = lines})
        ' The user lines are wrapped twice: first as a Ver_User_Pass_Strings message, then
        ' ConfigPack'ed with the AB string from the same user and encrypted password and with the
        ' connection's BaseInstanceID. Item 0 of the reply is "Success" or "Error".
        Dim packed As Byte() = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(user, encryptedPassword), client.BaseInstanceID(), body.ToArray)
        Return ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(Send(client, 1147, packed, user, encryptedPassword)))
    End Function

    <Fact>
    Public Sub GetsTheVersionWithCommand300()
        Dim client As OASTCPClient = Connect(m_Engine.Port)
        Try
            ' Empty credentials are enough for command 300, and 311 is the --version the fixture
            ' passed to the engine. The client's UseProtobuf and FENREVELVersion then report what
            ' this call learnt.
            Assert.Equal(311S, GetVersion(client, "", "").FENREVELVersion)
            Assert.True(client.UseProtobuf())
            Assert.Equal(311S, client.FENREVELVersion())
        Finally
            client.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LegacyPlainFrameReachesTheEngine()
        Dim client As OASTCPClient = Connect(m_Engine.Port)
        Try
            ' The older frame format, ClassByteConvert through SecureWelreZo, bypasses protobuf.
            ' Item 0 of the reply holds the version, and the client still switches to protobuf
            ' afterwards.
            Dim reply As Object() = ClassByteConvert.FromByte(client.SecureWelreZo(ClassByteConvert.ToByte(1, "GetVersion", New Object() {1})))
            Assert.Equal(311, CInt(reply(0)))
            Assert.True(client.UseProtobuf())
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Defines users on a fresh engine through the anonymous login, as the users page does before any user exists.</summary>
    Private Shared Sub DefineUsers(port As Integer, ParamArray lines As String())
        Dim admin As OASTCPClient = Connect(port)
        Try
            ' As in the other tests, the version call comes first on the connection, then the
            ' import with empty credentials.
            GetVersion(admin, "", "")
            Assert.Equal("Success", ImportUsers(admin, "", "", lines)(0))
        Finally
            admin.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CheckABRefusesAWrongPassword()
        Dim crypt As New ClassSecEncrypt(KeyPhrase)
        ' This test uses its own engine, not the shared one, so the users it defines start on an
        ' engine with none.
        Using engine As New EngineProcess
            ' The first line is the CSV header, and each following line is one user.
            DefineUsers(engine.Port, "Name,Password", "tester,pw1")

            ' As the log-in window sends it: the password encrypted with the key phrase.
            Dim wrong As OASTCPClient = Connect(engine.Port)
            Try
                ' The version call still succeeds with a wrong password, so the refusal seen next
                ' comes from the import's own check.
                Assert.Equal(311S, GetVersion(wrong, "tester", crypt.EncryptData("wrong")).FENREVELVersion)
                Assert.Equal({"Error", "Invalid user name or password"}, ImportUsers(wrong, "tester", crypt.EncryptData("wrong"), "Name,Password", "tester,pw2"))
            Finally
                wrong.Close()
            End Try
        End Using
    End Sub

    ''' <summary>The connect of a page (PropertyForm.ServiceConnect.xaml.vb GetWelreZoService): 319 before any log-in, then the 383 log-in check, which follows the latest CheckAB of the connection.</summary>
    <Fact>
    Public Sub ConnectReadsVersionRuntimeLicenseThenChecksTheLogIn()
        Dim crypt As New ClassSecEncrypt(KeyPhrase)
        Using engine As New EngineProcess
            DefineUsers(engine.Port, "Name,Password", "tester,pw1")
            Dim client As OASTCPClient = Connect(engine.Port)
            Try
                ' Empty user and password give the credentials for a call made before any log-in.
                Dim none As New ClassUserAndPassword("", "")
                ' Command 319 sends no body, and its reply decodes as Version_Runtime_License.
                Dim version As Version_Runtime_License = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New MemoryStream(Send(client, 319, Nothing, none.User, none.PasswordEncrypted)))
                Assert.Equal(311, version.Version)
                Assert.False(version.Runtime)
                Dim check As New MemoryStream
                ProtoBuf.Serializer.Serialize(check, New Ver_User_Pass With {.Version = 1})
                ' Every call reuses the same serialized Ver_User_Pass body and encrypts the given
                ' password afresh, so only the credentials differ between attempts.
                Dim logIn = Function(password As String) ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(Send(client, 383, check.ToArray, "tester", crypt.EncryptData(password))))
                ' The alternating sequence (wrong, right, wrong, right) shows that each 383 answer
                ' follows the latest attempt: a success does not persist past a later wrong
                ' password, and a failure does not block a later right one.
                Assert.Equal({"Error", "Invalid user name or password"}, logIn("wrong"))
                Assert.Equal("Success", logIn("pw1")(0))
                Assert.Equal("Error", logIn("wrong")(0))
                Assert.Equal("Success", logIn("pw1")(0))
            Finally
                client.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' After log-in the program keeps the node's login as a ClassUserAndPassword
    ''' (ModuleNetworkConnect.LogIn) and every later call hands its PasswordEncrypted to CheckAB.
    ''' </summary>
    <Fact>
    Public Sub StoredNetworkLoginPassesCheckAB()
        Using engine As New EngineProcess
            DefineUsers(engine.Port, "Name,Password", "tester,pw1")
            ' Built from the plain password, so the import below succeeds only if this object's
            ' PasswordEncrypted passes CheckAB.
            Dim login As New ClassUserAndPassword("tester", "pw1")
            Dim client As OASTCPClient = Connect(engine.Port)
            Try
                GetVersion(client, login.User, login.PasswordEncrypted)
                ' The import redefines tester with the same password, so it succeeds only because
                ' the credentials were accepted.
                Assert.Equal("Success", ImportUsers(client, login.User, login.PasswordEncrypted, "Name,Password", "tester,pw1")(0))
            Finally
                client.Close()
            End Try
        End Using
    End Sub
End Class
