' ServerDatabaseManager: the client info, the proxy it sets, and the sources as database ids.
Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ManagerTests

    <Fact>
    Public Sub ParsesTheClientInfoAndSetsItsProxy()
        ' ParseClientInfo fills all four of these through ByRef arguments.
        Dim appName As String = Nothing, appVersion As Double, buildDate As Date, opts As Hashtable = Nothing
        ' The letters before the digits become the name, the digits become the version and the
        ' next token becomes the build date. The comma-separated key=value pairs in parentheses
        ' land in the Hashtable.
        ServerDatabaseManager.ParseClientInfo(appName, appVersion, buildDate, opts, "EViews12 2026-12-15 (proxyserver=proxy.example,proxyuser=corp\me,proxypwd=secret)")
        Assert.Equal({"EViews", "12", "2026-12-15"}, {appName, CStr(appVersion), buildDate.ToString("yyyy-MM-dd")})
        Assert.Equal("corp\me", opts("proxyuser"))

        ' DefaultWebProxy is process-wide, which is why it is put back in Finally and why the
        ' assembly turns off parallel test runs.
        Dim saved = WebRequest.DefaultWebProxy
        Try
            Assert.True(New ServerDatabaseManager().SetProxyServer(opts))
            ' The bare host from proxyserver comes back as an http address with a trailing slash.
            Dim proxy = CType(WebRequest.DefaultWebProxy, WebProxy)
            Assert.Equal("http://proxy.example/", proxy.Address.ToString())
            ' "corp\me" is split at the backslash into domain "corp" and user "me", and proxypwd
            ' becomes the password.
            Dim cred = CType(proxy.Credentials, NetworkCredential)
            Assert.Equal({"corp", "me", "secret"}, {cred.Domain, cred.UserName, cred.Password})
        Finally
            WebRequest.DefaultWebProxy = saved
        End Try
    End Sub

    <Fact>
    Public Sub DescribesTheDatabaseTypeWithItsServer()
        Dim attributes As String = New ServerDatabaseManager().GetAttributes("EViews12 2026-12-15")
        Assert.Contains("type=worldbank", attributes)
        ' The expected server is read from EDX_WORLDBANK_SERVER. If that variable is unset, the
        ' concatenation expects "server=," instead.
        Assert.Contains("server=" & Environment.GetEnvironmentVariable("EDX_WORLDBANK_SERVER") & ",", attributes)
    End Sub

    <Fact>
    Public Sub ListsTheServersSourcesAsDatabaseIds()
        ' One row per source, with the name in column 0 and the source id in column 2. These
        ' expectations rely on the server listing these two sources first.
        Dim ids As String(,) = New ServerDatabaseManager().GetDatabaseIds(Nothing, Nothing, Nothing)
        Assert.Equal({"World Development Indicators", "2"}, {ids(0, 0), ids(0, 2)})
        Assert.Equal({"Africa Development Indicators", "11"}, {ids(1, 0), ids(1, 2)})
    End Sub

End Class
