''' <summary>
''' Every test that touches Ec-Menu.ini stands in this class, so that none runs beside another; each
''' starts from no file.
''' </summary>
Public Class IniProxyTests

    Private ReadOnly strIni As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ec-Menu.ini")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test, and File.Delete
    ''' does nothing when the file is missing.
    ''' </summary>
    Public Sub New()
        File.Delete(strIni)
    End Sub

    <Fact>
    Public Sub SaveThenLoadGivesTheUserProxyAndKeepsOtherLines()
        ' The other sections and keys are there to show that SaveToIni adds its own keys without
        ' disturbing the existing lines.
        File.WriteAllLines(strIni, {"[Main]", "Lang=IT", "[Options]", "Theme=Dark"})
        Dim saved As New ProxyManager With {.Type = ProxyManager.eProxyType.eUserProxy, .Address = "127.0.0.1",
            .Port = 3128, .NeedCredentials = True, .Login = "user", .Password = "secret"}
        Assert.True(saved.SaveToIni())

        Dim loaded As New ProxyManager
        Assert.True(loaded.LoadFromIni())
        Assert.Equal(ProxyManager.eProxyType.eUserProxy, loaded.Type)
        Assert.Equal("127.0.0.1", loaded.Address)
        Assert.Equal(3128, loaded.Port)
        Assert.True(loaded.NeedCredentials)
        Assert.Equal("user", loaded.Login)
        Assert.Equal("secret", loaded.Password)
        Dim proxy As WebProxy = Assert.IsType(Of WebProxy)(ProxyManager.GetProxyIni())
        Assert.Equal(New Uri("http://127.0.0.1:3128/"), proxy.Address)

        ' Saving again with credentials off must clear the password: the key stays with an empty
        ' value.
        saved.NeedCredentials = False
        Assert.True(saved.SaveToIni())
        Assert.True(loaded.LoadFromIni())
        Assert.False(loaded.NeedCredentials)
        Assert.Equal("", loaded.Password)
        Dim lines As String() = File.ReadAllLines(strIni)
        ' A count of exactly one shows that the second save replaced the UpdProxyPW line instead
        ' of adding another.
        Assert.Equal(1, lines.Count(Function(l) l = "UpdProxyPW="))
        Assert.Contains("Lang=IT", lines)
        Assert.Contains("Theme=Dark", lines)
    End Sub

    <Fact>
    Public Sub LoadFromIniGivesDefaultsWithoutFileAndFalseOnABadPort()
        Dim pm As New ProxyManager
        ' With no file, loading still succeeds and yields the defaults: system proxy on port 8080.
        Assert.True(pm.LoadFromIni())
        Assert.Equal(ProxyManager.eProxyType.eSystemProxy, pm.Type)
        Assert.Equal(8080, pm.Port)

        ' The lower-case section and key and the spaces around them still match. The port "abc"
        ' makes LoadFromIni return False, yet Type N is still applied, and Login reads as empty
        ' although the file holds "user".
        File.WriteAllLines(strIni, {"[options]", " updproxy = N ", "UpdProxyPort=abc", "UpdProxyLogin=user"})
        Assert.False(pm.LoadFromIni())
        Assert.Equal(ProxyManager.eProxyType.eNoProxy, pm.Type)
        Assert.Equal("", pm.Login)
    End Sub

    <Fact>
    Public Sub PropertyChangedTellsWhatLoadFromIniAndTestProxySet()
        ' Port 0 lets the system choose a free port, which stub.Port reports afterwards.
        Dim stub As New ProxyStub.ProxyStub(0)
        Try
            File.WriteAllLines(strIni, {"[Options]", "UpdProxy=Y", "UpdProxyIP=127.0.0.1", "UpdProxyPort=" & stub.Port})
            Dim names As New List(Of String)
            Dim pm As New ProxyManager
            AddHandler pm.PropertyChanged, Sub(sender, e) names.Add(e.PropertyName)
            Assert.True(pm.LoadFromIni())
            ' Only the first three notifications are checked, in this order, because the load may
            ' raise further ones after them.
            Assert.Equal({"Type", "Address", "Port"}, names.Take(3))
            names.Clear()
            Assert.True(pm.TestProxy())
            ' TestProxy is expected to announce its new LastTestResult, so a bound view can show
            ' the outcome.
            Assert.Contains("LastTestResult", names)
        Finally
            stub.Stop()
        End Try
    End Sub

End Class
