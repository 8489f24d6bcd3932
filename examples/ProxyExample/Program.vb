''' <summary>
''' ProxyExample [N|A|Y [ADDRESS PORT [LOGIN PASSWORD]]]: saves the given proxy settings to Ec-Menu.ini,
''' then loads them as the updater does, shows the proxy and tests the connection.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        If args.Length > 0 Then
            Dim oSave As New EcUpdate.ProxyManager
            ' An unrecognised first argument leaves Type as a new ProxyManager has it, and the
            ' other arguments still apply.
            Select Case args(0)
                Case "N" : oSave.Type = EcUpdate.ProxyManager.eProxyType.eNoProxy
                Case "A" : oSave.Type = EcUpdate.ProxyManager.eProxyType.eSystemProxy
                Case "Y" : oSave.Type = EcUpdate.ProxyManager.eProxyType.eUserProxy
            End Select
            ' Address and port are set only when both are given; a non-numeric port makes CInt
            ' throw before anything is saved.
            If args.Length > 2 Then
                oSave.Address = args(1)
                oSave.Port = CInt(args(2))
            End If
            oSave.NeedCredentials = args.Length > 4
            If oSave.NeedCredentials Then
                oSave.Login = args(3)
                oSave.Password = args(4)
            End If
            Console.WriteLine("SaveToIni: " & oSave.SaveToIni())
        End If

        ' A separate instance shows what the file now holds, which is the earlier settings when no
        ' argument was given.
        Dim oProxy As New EcUpdate.ProxyManager
        Console.WriteLine("LoadFromIni: " & oProxy.LoadFromIni())
        Console.WriteLine("Type=" & oProxy.Type.ToString & " Address=" & oProxy.Address & " Port=" & oProxy.Port &
                          " NeedCredentials=" & oProxy.NeedCredentials & " Login=" & oProxy.Login)
        Dim google As New Uri("http://www.google.com")
        Dim proxy As Net.IWebProxy = oProxy.GetProxy()
        ' GetProxy gives Nothing for a direct connection; otherwise the proxy object chooses the
        ' URI used to reach the address.
        Console.WriteLine("Proxy for " & google.ToString & ": " & If(proxy Is Nothing, "none (direct)", proxy.GetProxy(google).ToString))
        Console.WriteLine("TestProxy: " & oProxy.TestProxy() & " (" & oProxy.LastTestResult & ")")
    End Sub

End Module
