' Stand-in for the World Bank API server (api.worldbank.org/v2). It serves, over HTTPS on
' localhost, the endpoints EdxWorldBank calls, computing every reply from data.json and the query:
' paging, mrv, mrnev, frequency, and a status 400 error reply for an unknown id.
' Usage: WorldBankServer <port> <cert.pem> <key.pem>
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json.Nodes
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http

Module Program

    Private data As JsonNode

    Sub Main(args As String())
        data = JsonNode.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "data.json")))
        Dim cert = X509Certificate2.CreateFromPemFile(args(1), args(2))
        Dim builder = WebApplication.CreateBuilder()
        builder.WebHost.ConfigureKestrel(Sub(k) k.ListenLocalhost(CInt(args(0)), Sub(l) l.UseHttps(cert)))
        Dim app = builder.Build()
        app.Run(AddressOf Serve)
        app.Run()
    End Sub

    ''' <summary>
    ''' Every reply is JSON whatever format the query asks for, unlike the World Bank API, which
    ''' answers in XML unless format=json is given.
    ''' </summary>
    Private Function Serve(ctx As HttpContext) As Task
        Dim q = ctx.Request.Query
        Dim parts = ctx.Request.Path.Value.Trim("/"c).Split("/"c).SkipWhile(Function(p) p = "v2").ToArray()
        Dim route = String.Join("/", parts.Select(Function(p, i) If(i Mod 2 = 1 AndAlso parts.Length > 2, "*", p)))
        Dim rows As IEnumerable(Of JsonNode) = Nothing
        Select Case route
            Case "sources"
                rows = Items("sources").Select(Function(s) Obj("id", s("id"), "name", s("name"), "url", "", "dataavailability", "Y"))
            Case "countries"
                rows = Items("countries")
            Case "topics"
                rows = Items("topics")
            Case "indicators"
                rows = Items("indicators").Select(AddressOf IndicatorReply)
            Case "source/*/indicators"
                If Find("sources", "id", parts(1)) IsNot Nothing Then rows = Items("indicators").Where(Function(i) CStr(i("source")) = parts(1)).Select(AddressOf IndicatorReply)
            Case "topic/*/indicator"
                If Find("topics", "id", parts(1)) IsNot Nothing Then rows = Items("indicators").Where(Function(i) i("topics").AsArray().Any(Function(t) CStr(t) = parts(1))).Select(AddressOf IndicatorReply)
            Case "countries/*/indicators/*", "country/*/indicator/*"
                Dim indicator = Find("indicators", "id", parts(3))
                ' One country code, matched case-insensitively on iso2Code or id, or all; unlike
                ' the World Bank API, a semicolon-separated list of countries matches nothing here
                ' and gets the 400 reply.
                Dim countries = Items("countries").Where(Function(c) parts(1) = "all" OrElse String.Equals(CStr(c("iso2Code")), parts(1), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(c("id")), parts(1), StringComparison.OrdinalIgnoreCase))
                If indicator IsNot Nothing AndAlso countries.Any() Then rows = countries.SelectMany(Function(c) Observations(indicator, c, q))
        End Select
        If rows Is Nothing Then
            ctx.Response.StatusCode = 400
            Return Reply(ctx, New JsonArray(Obj("message", New JsonArray(Obj("id", "120", "value", "The provided parameter value is not valid")))))
        End If

        Dim all = rows.ToList()
        Dim perPage = If(q.ContainsKey("per_page"), CInt(q("per_page")), 50)
        Dim page = If(q.ContainsKey("page"), CInt(q("page")), 1)
        Dim onPage = all.Skip((page - 1) * perPage).Take(perPage).Select(Function(r) r.DeepClone()).ToArray()
        Dim header = Obj("page", page, "pages", Math.Max(1, CInt(Math.Ceiling(all.Count / perPage))), "per_page", perPage, "total", all.Count)
        Return Reply(ctx, New JsonArray(header, If(onPage.Length = 0, Nothing, New JsonArray(onPage))))
    End Function

    ''' <summary>
    ''' One country's observations of an indicator, newest first: of the asked frequency (annual
    ''' when none is asked), cut to the mrv most recent or the mrnev most recent non-empty ones.
    ''' </summary>
    Private Function Observations(indicator As JsonNode, country As JsonNode, q As IQueryCollection) As IEnumerable(Of JsonNode)
        Dim series = data("observations")(CStr(indicator("id")))(CStr(country("iso2Code")))
        If series Is Nothing Then Return Enumerable.Empty(Of JsonNode)()
        Dim freq = If(q.ContainsKey("frequency"), CStr(q("frequency")).ToUpper(), "Y")
        Dim dates = series.AsObject().
            Where(Function(d) If(d.Key.Contains("Q"), "Q", If(d.Key.Contains("M"), "M", "Y")) = freq).
            OrderByDescending(Function(d) d.Key, StringComparer.Ordinal).ToList()
        If q.ContainsKey("mrnev") Then dates = dates.Where(Function(d) d.Value IsNot Nothing).Take(CInt(q("mrnev"))).ToList()
        If q.ContainsKey("mrv") Then dates = dates.Take(CInt(q("mrv"))).ToList()
        ' decimal is always 1 here, unlike the World Bank API, where it depends on the indicator
        ' (0 for total population, for example).
        Return dates.Select(Function(d) Obj("indicator", Obj("id", indicator("id"), "value", indicator("name")),
                                            "country", Obj("id", country("iso2Code"), "value", country("name")),
                                            "countryiso3code", country("id"), "date", d.Key, "value", d.Value,
                                            "unit", "", "obs_status", "", "decimal", 1))
    End Function

    Private Function IndicatorReply(i As JsonNode) As JsonNode
        Dim source = Find("sources", "id", CStr(i("source")))
        Dim topics = i("topics").AsArray().Select(Function(t) Obj("id", t, "value", Find("topics", "id", CStr(t))("value")))
        Return Obj("id", i("id"), "name", i("name"), "source", Obj("id", source("id"), "value", source("name")),
                   "sourceNote", i("sourceNote"), "sourceOrganization", i("sourceOrganization"), "topics", New JsonArray(topics.ToArray()))
    End Function

    Private Function Items(name As String) As IEnumerable(Of JsonNode)
        Return data(name).AsArray()
    End Function

    Private Function Find(name As String, field As String, value As String) As JsonNode
        Return Items(name).FirstOrDefault(Function(n) String.Equals(CStr(n(field)), value, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A JSON object of name/value pairs, in the order given; values are copied.
    ''' </summary>
    Private Function Obj(ParamArray pairs As Object()) As JsonObject
        Dim o As New JsonObject()
        For k = 0 To pairs.Length - 1 Step 2
            Dim v = pairs(k + 1)
            o.Add(CStr(pairs(k)), If(TypeOf v Is JsonNode, CType(v, JsonNode).DeepClone(), JsonValue.Create(v)))
        Next
        Return o
    End Function

    Private Function Reply(ctx As HttpContext, body As JsonNode) As Task
        ctx.Response.ContentType = "application/json"
        Return ctx.Response.WriteAsync(body.ToJsonString())
    End Function

End Module
