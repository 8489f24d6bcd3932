' Holds proxy settings for outgoing web requests and raises PropertyChanged on every property set,
' so bound controls follow each change. LoadFromIni and SaveToIni move the settings through IniGet
' and IniSet under the INI_FILE and INI_OPTS names, storing Type as the letters N, A and Y.
' GetProxy turns the settings held in memory into an IWebProxy, and GetProxyIni runs the load and
' then the build for callers that only need the proxy. TestProxy sends a GET request through
' GetProxy and leaves a readable outcome in LastTestResult.
Imports System
Imports System.Net
Imports System.IO
Imports System.Resources
Imports System.ComponentModel


Public Class ProxyManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Every IniGet and IniSet call passes INI_FILE as its first argument and INI_OPTS as its
    ''' second, so all keys live in one section.
    ''' </summary>
    Public Const INI_FILE As String = "Ec-Menu"
    Public Const INI_OPTS As String = "Options"

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' On disk eNoProxy is stored as "N", eSystemProxy as "A" and eUserProxy as "Y".
    ''' </summary>
    Public Enum eProxyType
        eNoProxy = 0
        eSystemProxy = 1
        eUserProxy = 2
    End Enum

    ''' <summary>
    ''' Type stays at the system proxy after a load if the stored letter matches none of the three
    ''' cases.
    ''' </summary>
    Private _Type As eProxyType = eProxyType.eSystemProxy
    Property Type() As eProxyType
        Get
            Return _Type
        End Get
        Set(ByVal value As eProxyType)
            _Type = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Type"))
        End Set
    End Property

    ''' <summary>
    ''' This address is used only when GetProxy builds a user proxy; LoadFromIni also passes it to
    ''' IniGet as the fallback value.
    ''' </summary>
    Private _Address As String = "125.1.1.1"
    Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            _Address = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Address"))
        End Set
    End Property

    Private _Port As Integer = 8080
    Property Port() As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            _Port = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Port"))
        End Set
    End Property

    ''' <summary>
    ''' LoadFromIni sets this from Login and does not read a key of its own. For example, a Login of
    ''' "  " trims to empty and gives False.
    ''' </summary>
    Private _NeedCredentials As Boolean = False
    Property NeedCredentials() As Boolean
        Get
            Return _NeedCredentials
        End Get
        Set(ByVal value As Boolean)
            _NeedCredentials = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NeedCredentials"))
        End Set
    End Property

    Private _Login As String = ""
    Property Login() As String
        Get
            Return _Login
        End Get
        Set(ByVal value As String)
            _Login = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Login"))
        End Set
    End Property

    Private _Password As String = ""
    Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Password"))
        End Set
    End Property

    ''' <summary>
    ''' TestProxy clears this at the start of each test, so a stale message never survives a new
    ''' run.
    ''' </summary>
    Private _LastTestResult As String = ""
    Property LastTestResult() As String
        Get
            Return _LastTestResult
        End Get
        Set(ByVal value As String)
            _LastTestResult = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LastTestResult"))
        End Set
    End Property


    ''' <summary>
    ''' For eNoProxy ret is never assigned, so the method returns Nothing. A request with Proxy set
    ''' to Nothing uses no proxy at all.
    ''' </summary>
    Function GetProxy() As IWebProxy

        Dim ret As IWebProxy = Nothing

        Select Case Me.Type

            Case eProxyType.eNoProxy

            Case eProxyType.eSystemProxy
                ret = WebRequest.GetSystemWebProxy
                ' use default credentials for system proxy
                ret.Credentials = CredentialCache.DefaultNetworkCredentials
                If Me.NeedCredentials Then
                    ' override with custom credentials
                    ret.Credentials = New NetworkCredential(Me.Login, Me.Password)
                End If

            ' This branch handles eUserProxy and also any integer cast to the enum that is outside
            ' its three values.
            Case Else
                ret = New WebProxy(Me.Address, Me.Port)
                If Me.NeedCredentials Then
                    ret.Credentials = New NetworkCredential(Me.Login, Me.Password)
                End If

        End Select

        Return ret
    End Function

    ''' <summary>
    ''' The Boolean from LoadFromIni is ignored. After a failed load the proxy is built from the
    ''' keys read before the failure, plus the defaults.
    ''' </summary>
    Shared Function GetProxyIni() As IWebProxy
        Dim oProxy As New ProxyManager
        oProxy.LoadFromIni()
        Return oProxy.GetProxy
    End Function

    ''' <summary>
    ''' Returns False on any exception. Each property set raises PropertyChanged, so listeners are
    ''' notified once for every key read.
    ''' </summary>
    Function LoadFromIni() As Boolean

        Dim ret As Boolean = True

        'leggo da file .ini la configurazione di PROXY e CREDENTIALS
        Try
            Dim s As String = IniGet(INI_FILE, INI_OPTS, "UpdProxy", "A")
            ' Any other text, including an empty value, leaves Type unchanged.
            Select Case s
                Case "N" : Me.Type = eProxyType.eNoProxy
                Case "Y" : Me.Type = eProxyType.eUserProxy
                Case "A" : Me.Type = eProxyType.eSystemProxy
            End Select
            Me.Address = IniGet(INI_FILE, INI_OPTS, "UpdProxyIP", Me.Address)
            ' CInt throws on non-numeric text. The Catch then leaves Login, Password and
            ' NeedCredentials as they were, because they are read afterwards.
            Me.Port = CInt(IniGet(INI_FILE, INI_OPTS, "UpdProxyPort", Me.Port.ToString))
            Me.Login = IniGet(INI_FILE, INI_OPTS, "UpdProxyLogin", "")
            Me.Password = IniGet(INI_FILE, INI_OPTS, "UpdProxyPW", "")
            Me.NeedCredentials = (Me.Login.Trim.Length > 0)
        Catch ex As Exception
            ret = False
        End Try

        Return ret
    End Function

    Function SaveToIni() As Boolean

        Dim ret As Boolean = True

        Try
            'scrivo nel file .ini la configurazione di PROXY e CREDENTIALS
            ' Keys are written in order. If a later IniSet throws, the earlier keys stay
            ' written and the method returns False.
            Select Case Me.Type
                Case eProxyType.eNoProxy : IniSet(INI_FILE, INI_OPTS, "UpdProxy", "N")
                Case eProxyType.eSystemProxy : IniSet(INI_FILE, INI_OPTS, "UpdProxy", "A")
                Case eProxyType.eUserProxy : IniSet(INI_FILE, INI_OPTS, "UpdProxy", "Y")
            End Select
            IniSet(INI_FILE, INI_OPTS, "UpdProxyIP", Me.Address)
            IniSet(INI_FILE, INI_OPTS, "UpdProxyPort", Me.Port.ToString)

            ' Writing empty strings when credentials are off means the next LoadFromIni reads an
            ' empty Login and sets NeedCredentials back to False.
            If Me.NeedCredentials Then
                IniSet(INI_FILE, INI_OPTS, "UpdProxyLogin", Me.Login)
                IniSet(INI_FILE, INI_OPTS, "UpdProxyPW", Me.Password)
            Else
                IniSet(INI_FILE, INI_OPTS, "UpdProxyLogin", "")
                IniSet(INI_FILE, INI_OPTS, "UpdProxyPW", "")
            End If

        Catch ex As Exception
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns True only for a 200 OK response. Any other status returns False but still fills
    ''' LastTestResult.
    ''' </summary>
    Function TestProxy() As Boolean

        Dim ret As Boolean = True

        Me.LastTestResult = String.Empty

        Try

            ' The target URL is fixed. The request uses the settings held in memory, not the ini,
            ' so unsaved edits can be tested.
            Dim req As HttpWebRequest = WebRequest.Create("http://www.google.com")
            req.Method = "GET"
            req.Proxy = Me.GetProxy()

            Dim resp As HttpWebResponse
            Try
                resp = req.GetResponse
            Catch wex As WebException When wex.Response IsNot Nothing
                ' GetResponse throws on any status but 2xx; its response still goes to the checks below
                resp = wex.Response
            End Try

            ' For example, a 407 status sets ret to False and then picks one of the two credential
            ' messages below.
            If resp.StatusCode <> HttpStatusCode.OK Then
                ret = False
            End If

            Select Case resp.StatusCode
                Case HttpStatusCode.ProxyAuthenticationRequired

                    ' The invalid-credentials message appears only for a user proxy with
                    ' credentials. A system proxy with custom credentials gets the
                    ' credentials-required message instead.
                    If Me.Type = eProxyType.eUserProxy AndAlso Me.NeedCredentials Then
                        Me.LastTestResult = "Le credenziali di accesso specificate non sono valide!"
                    Else
                        Me.LastTestResult = "Il server proxy richiede le credenziali di accesso."
                    End If

                Case Else
                    ' For a 200 response this is the server's status text, which is shown as the
                    ' result.
                    Me.LastTestResult = resp.StatusDescription

            End Select

            resp.Close()

        Catch ex As Exception
            ' This also catches WebException without a response, such as a name lookup failure or
            ' a timeout, and stores its message.
            Me.LastTestResult = ex.Message
            ret = False
        End Try

        Return ret

    End Function

End Class
