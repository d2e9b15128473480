' Serves the World Bank data source to EViews as a COM database manager. GetAttributes parses the
' client info string, applies any proxy options to the process-wide default web proxy, and returns
' the source's attribute string. GetDatabaseIds lists the server's sources through a temporary
' ServerDatabase, and OpenDb returns a ServerDatabase for one source; both use defaultServerUrl
' rather than the server argument. Calls that would create, copy, delete, rename or configure do
' nothing or return False.
Imports EViewsEdx

Imports Newtonsoft.Json
Imports System.Net

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients that create this
''' class by its ProgId reach it only through IDatabaseManager.
''' </summary>
<System.Runtime.InteropServices.ProgId("EdxWorldBank.DatabaseManager")>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class ServerDatabaseManager
    Implements IDatabaseManager

    ''' <summary>
    ''' Same string as the ProgId attribute on the class.
    ''' </summary>
    Public Const myProgId As String = "EdxWorldBank.DatabaseManager"

    ''' <summary>
    ''' Host and path with no scheme, from EDX_WORLDBANK_SERVER when that is set. It is reported as server= in GetAttributes and forced onto
    ''' every database in OpenDb.
    ''' </summary>
    Private defaultServerUrl As String = If(Environment.GetEnvironmentVariable("EDX_WORLDBANK_SERVER"), "api.worldbank.org/v2")


    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern
    End Sub


    Public Sub Close() Implements IDatabaseManager.Close
    End Sub

    ''' <summary>
    ''' Always returns False and leaves prefs unchanged; none of the arguments are read.
    ''' </summary>
    Public Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        Return False
    End Function

    Public Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

    ''' <summary>
    ''' The proxy step runs before the attributes are built, with useSSL left False, so only the
    ''' proxyserver option counts here and proxyserverssl is ignored. Entries without = (dbids,
    ''' nocreate, readonly) are bare flags in the comma-separated list.
    ''' </summary>
    Public Function GetAttributes(clientInfo As String) As Object Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As Date
        Dim opts As Hashtable = Nothing
        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)
        SetProxyServer(opts)
        Return "name=World Development Indicators, " &
            "description=WorldBank Database, " &
            "type=worldbank, " &
            "login=server, " &
            "server=" & defaultServerUrl & "," &
            "dbidlabel=Data Source, " &
            "dbids, " &
            "nocreate, " &
            "readonly, " &
            "sig=YOUR_EDX_SIGNATURE, " &
            "features=0x80000000, " &
            "search=browser, " &
            "searchattr=name," &
            "uses_questionmark=1," &
            "dotnet=46," &
            "minver=100"
    End Function

    ''' <summary>
    ''' Returns a rows-by-3 string array, one row per source: column 0 the name, column 1 Nothing,
    ''' column 2 the id. The server, username and password arguments are not read; the list always
    ''' comes from defaultServerUrl.
    ''' </summary>
    Public Function GetDatabaseIds(server As String, username As String, password As String) As Object Implements IDatabaseManager.GetDatabaseIds
        Dim dbList As New ArrayList()
        GetSources(dbList)

        ' VB array bounds are inclusive, so 3 sources give rows 0 to 2; an empty list gives upper
        ' bound -1 and a zero-row array.
        Dim ids(dbList.Count - 1, 2) As String

        Dim count = 0
        ' Every element must be a WorldBankSourceInfo, because For Each casts each one and throws
        ' on any other type.
        For Each row As WorldBankSourceInfo In dbList
            ids(count, 0) = row.sourceName
            ids(count, 1) = Nothing
            ids(count, 2) = row.sourceId
            count += 1
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Adds the server's sources to dbList as WorldBankSourceInfo items.
    ''' </summary>
    Private Sub GetSources(ByRef dbList As ArrayList)
        ' Temporary connection with an empty database id and no credentials, closed once the
        ' sources are read.
        Dim db As New ServerDatabase("", defaultServerUrl, Nothing, Nothing)
        db.ReadAllSources(dbList)
        db.Close()
    End Sub

    Public Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase Implements IDatabaseManager.OpenDb
        ' Overwrites the caller's server so every database opens on defaultServerUrl; oc_mode and
        ' rw_mode are not passed on.
        server = defaultServerUrl
        Return New ServerDatabase(databaseId, server, username, password)
    End Function

    Public Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        Return False
    End Function

    Public Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

    Public Sub SetPreferences(prefs As String) Implements IDatabaseManager.SetPreferences
    End Sub

    ''' <summary>
    ''' Expects space-separated words: a name with a numeric version suffix, a build date, then a
    ''' parenthesised option list such as (proxyserver=host). A missing date gives Date.MinValue,
    ''' and a missing or unparenthesised option list leaves opts empty.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date, ByRef opts As Hashtable, clientInfo As String)
        Dim words As String() = clientInfo.Split(" "c)
        If words.Count >= 1 Then
            Dim nameAndVersion As String = words(0)
            Dim nameLen As Integer = Len(nameAndVersion)
            appVersion = -1

            ' Tries ever longer suffixes and keeps the last numeric one, so the longest numeric
            ' suffix wins: for EViews12 the suffix 2 gives version 2, then 12 gives appName EViews
            ' and version 12, and s12 fails. With no numeric suffix, appName is left as passed in
            ' and appVersion stays -1.
            While nameLen > 0
                Dim lastpart As String = nameAndVersion.Substring(nameLen - 1)
                If IsNumeric(lastpart) Then
                    appName = Left(nameAndVersion, nameLen - 1)
                    appVersion = CDbl(lastpart)
                End If

                nameLen -= 1
            End While

        Else
            appName = Nothing
            appVersion = -1
        End If

        If words.Count >= 2 Then
            ' CDate throws if the second word is not a readable date.
            buildDate = CDate(words(1))
        Else
            buildDate = Date.MinValue
        End If

        opts = New Hashtable()
        If words.Count >= 3 Then
            Dim parms As String = words(2)

            ' Only a word of at least three characters wrapped in parentheses is parsed; (a=1,b)
            ' yields a mapped to 1 and b mapped to Nothing.
            If parms.Length > 2 And Left(parms, 1) = "(" And Right(parms, 1) = ")" Then
                parms = Mid(parms, 2, Len(parms) - 2)
                Dim parmarr As String() = parms.Split(","c)
                For Each s_orig As String In parmarr
                    Dim s As String = Trim(s_orig)
                    Dim p As Integer = s.IndexOf("=")
                    Dim parmname As String
                    Dim parmvalue As String
                    If p >= 0 Then
                        parmname = Trim(Left(s, p))
                        ' p is zero-based but Mid is one-based, so p + 2 starts just after the
                        ' equals sign: for proxyuser=ann, p is 9 and the value is ann.
                        parmvalue = Trim(Mid(s, p + 2))
                    Else
                        parmname = s
                        parmvalue = Nothing
                    End If


                    ' Hashtable.Add throws on a repeated option name, and later lookups such as
                    ' opts.Item("proxyserver") are case-sensitive.
                    opts.Add(parmname, parmvalue)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True after installing a proxy built from the proxy options, or False after only
    ''' setting default credentials on the existing default proxy. Either way it changes the shared
    ''' WebRequest.DefaultWebProxy, which every later request in the process that uses the default
    ''' proxy picks up. An option given without a value has a Nothing value, so it counts as absent.
    ''' </summary>
    Public Function SetProxyServer(ByRef opts As Hashtable, Optional useSSL As Boolean = False) As Object
        'Note: We are aware that WebRequest.DefaultProxy is marked as [obsolete].  This particular
        'method of how the proxy server is set is mandated by the EViewsEdxNetLib DLL.
        If opts.Item("proxyserver") IsNot Nothing Then
            Dim proxyuser As String = CStr(opts.Item("proxyuser"))
            Dim proxypwd As String = CStr(opts.Item("proxypwd"))
            Dim scheme As String
            Dim port As Integer
            Dim server As String
            If useSSL = False Or opts.Item("proxyserverssl") Is Nothing Then
                scheme = "http"
                port = 80
                server = CStr(opts.Item("proxyserver"))
            Else
                scheme = "https"
                port = 443
                server = CStr(opts.Item("proxyserverssl"))
            End If

            If server.Contains(":") = False Then server = server & ":" & CStr(port)

            Dim cred As Net.NetworkCredential = Nothing
            If proxyuser IsNot Nothing Then
                If proxyuser.Contains("\") = False Then
                    cred = New Net.NetworkCredential(proxyuser, proxypwd)
                Else
                    Dim k As Integer = proxyuser.IndexOf("\"c)
                    Dim domain As String = Left(proxyuser, k)
                    proxyuser = Mid(proxyuser, k + 2)
                    cred = New Net.NetworkCredential(proxyuser, proxypwd, domain)
                End If
            End If

            Dim proxy_string As String = scheme + "://" + server + "/"
            If cred IsNot Nothing Then
                System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy(proxy_string, False, Nothing, cred)
            Else
                System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy(proxy_string, False, Nothing, Net.CredentialCache.DefaultCredentials)
            End If

            Return True
        Else
            System.Net.WebRequest.DefaultWebProxy.Credentials = Net.CredentialCache.DefaultCredentials
            Return False
        End If
    End Function

End Class
