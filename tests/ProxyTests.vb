''' <summary>
''' GetProxy in its three modes, and TestProxy against the proxy stand-in of stubs/ on 127.0.0.1.
''' </summary>
Public Class ProxyTests

    <Fact>
    Public Sub GetProxyFollowsTheModeAndTheCredentials()
        ' No-proxy mode gives Nothing, which callers treat as a direct connection.
        Dim pm As New ProxyManager With {.Type = ProxyManager.eProxyType.eNoProxy}
        Assert.Null(pm.GetProxy())

        pm.Type = ProxyManager.eProxyType.eSystemProxy
        ' Without credentials, system mode carries the process's default network credentials, the
        ' very same cached instance.
        Assert.Same(CredentialCache.DefaultNetworkCredentials, pm.GetProxy().Credentials)
        pm.NeedCredentials = True
        pm.Login = "user"
        pm.Password = "secret"
        ' With NeedCredentials on, system mode carries Login and Password as a NetworkCredential
        ' instead.
        Dim cred As NetworkCredential = pm.GetProxy().Credentials
        Assert.Equal("user", cred.UserName)
        Assert.Equal("secret", cred.Password)

        pm.Type = ProxyManager.eProxyType.eUserProxy
        pm.Address = "127.0.0.1"
        pm.Port = 3128
        Dim proxy As WebProxy = Assert.IsType(Of WebProxy)(pm.GetProxy())
        Assert.Equal(New Uri("http://127.0.0.1:3128/"), proxy.Address)
        Assert.Equal("secret", CType(proxy.Credentials, NetworkCredential).Password)
        pm.NeedCredentials = False
        ' Unlike system mode, the user proxy then has no credentials at all rather than the
        ' default ones.
        Assert.Null(pm.GetProxy().Credentials)
    End Sub

    <Fact>
    Public Sub TestProxyThroughTheUserProxyChecksTheCredentials()
        ' This stub answers 407 unless the request's Proxy-Authorization header carries Basic
        ' credentials for user and secret.
        Dim stub As New ProxyStub.ProxyStub(0, "user", "secret")
        Try
            Dim pm As New ProxyManager With {.Type = ProxyManager.eProxyType.eUserProxy, .Address = "127.0.0.1",
                .Port = stub.Port, .NeedCredentials = True, .Login = "user", .Password = "secret"}
            Assert.True(pm.TestProxy())
            Assert.Equal("OK", pm.LastTestResult)

            pm.Password = "wrong"
            Assert.False(pm.TestProxy())
            ' A 407 reply from the proxy becomes this message, while a success gives "OK".
            Assert.Equal("Le credenziali di accesso specificate non sono valide!", pm.LastTestResult)
        Finally
            stub.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TestProxyThroughTheSystemProxyReadsHttpProxy()
        Dim stub As New ProxyStub.ProxyStub(0)
        Dim strOld As String = Environment.GetEnvironmentVariable("http_proxy")
        Try
            ' System mode should find the proxy through http_proxy, which points at the stub here;
            ' Finally restores the old value so that later tests see the environment they started
            ' with.
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & stub.Port)
            Dim pm As New ProxyManager With {.Type = ProxyManager.eProxyType.eSystemProxy, .Address = "127.0.0.1"}
            ' LastTestResult is passed as the assertion message, so a failure shows why the test
            ' did not get through.
            Assert.True(pm.TestProxy(), pm.LastTestResult)
        Finally
            Environment.SetEnvironmentVariable("http_proxy", strOld)
            stub.Stop()
        End Try
    End Sub

End Class
