' Serves the World Bank web API to EViews as a read-only database and as the data source for the
' category browser. Each request URL is built from serverUrl and fetched through FetchUrl, which
' keeps a shared five-minute cache of replies. The reply bytes are attached to the single
' JsonReader that the WorldBankParser was built on, and the parser is then asked to turn them into
' series values, attributes, countries, indicators or category nodes. Reading a series takes two
' requests: a one-row request whose header gives the total row count, then a request sized to that
' total. Searches fill searchEnumerator, which SearchNext then walks, and category browsing goes
' through CacheCategoryInfo, which maps fixed numeric id ranges onto API requests. Failures reach
' EViews as COMException.
Imports System.Runtime.InteropServices
Imports EViewsEdx
Imports System.Net
Imports System.IO

Public Class ServerDatabase
    Implements IDatabase
    Implements CategoryBrowserControl.ICategorySource
    ''' <summary>
    ''' Page size for the paged indicator listings in CacheCategoryInfo (the Indicators node, the
    ''' country nodes and the topic nodes). The browser's page number is sent with it, so page 3
    ''' asks for "&amp;per_page=25&amp;page=3".
    ''' </summary>
    Private Const PER_PAGE As Integer = 25
    Private serverUrl As String
    ''' <summary>
    ''' Cap on the number of matches that SearchIndicators collects. The constructor sets it to 100,
    ''' and the check runs after each add, so the 101st match throws.
    ''' </summary>
    Private numberOfIndicatorsToEvaluate As Integer = 0

    ''' <summary>
    ''' One reader is shared by every request in this class. Each fetch re-attaches it to new bytes,
    ''' so a parser call must come right after the AttachToData of the reply it is meant to read.
    ''' Close detaches it.
    ''' </summary>
    Private tokenizer As EViewsEdx.JsonReader
    Private parser As WorldBankParser
    Public seriesSearchText As String = Nothing
    ''' <summary>
    ''' Name of the selected source. CacheCategoryInfo turns it into an id through
    ''' parser.GetSourceId and reads its Length, so it must not be Nothing when the root or country
    ''' branches run. An empty name gives the root no children and sends country nodes to the topics
    ''' list instead.
    ''' </summary>
    Public selectedSource As String = Nothing
    ''' <summary>
    ''' Stays -1 until SaveStartupCategory stores the browser's last node. A negative id makes
    ''' CacheCategoryInfo start at the root node 900000000.
    ''' </summary>
    Private browserStartupCategory As Integer = -1

    ''' <summary>
    ''' Cursor that SearchNext advances. SearchByAttributes points it at a hashtable of filtered
    ''' matches, PrepareBrowserSelection points it at the selected series, and SearchAbort clears
    ''' it.
    ''' </summary>
    Private searchEnumerator As IDictionaryEnumerator = Nothing
    ''' <summary>
    ''' Outer loop of the country-by-indicator walk in SearchIndicators and SearchNext. When it is
    ''' Nothing, SearchNext reads searchEnumerator once, taking object ids from its keys.
    ''' </summary>
    Private allCountriesEnumerator As IDictionaryEnumerator = Nothing

    ''' <summary>
    ''' Set by SetPageNumber and passed by ReadAllCountries. CacheCategoryInfo has a parameter with
    ''' the same name, which hides this field inside that method.
    ''' </summary>
    Private pageNumber As Integer = 1
    ''' <summary>
    ''' Country code used to restrict indicator lists. It is set as a side effect of
    ''' ReadObjectAttributesCore and of the country-node branch, and read by the topic-node branch.
    ''' The Topics branch resets it to Nothing.
    ''' </summary>
    Private countryId As String = Nothing
    Private countryInfo As WorldBankCountryInfo = Nothing
    ''' <summary>
    ''' Shared copy of the parser from the most recently constructed instance, so a second instance
    ''' replaces the first one's value.
    ''' </summary>
    Friend Shared wbp As WorldBankParser

    ' Our URL cache will allow us to avoid multiple fetches of the same URL during processing
    ' Urls remain in the cache for 5 minutes and are then checked against the WB server again
    Private Shared mhtURLCache As New Hashtable

    Private searchSuffix() As String = Nothing
    Private currentSearchSuffix As Integer = 0
    ''' <summary>
    ''' Pattern used with the Like operator in SearchIndicators and SearchNext. Only
    ''' SearchByAttributes sets it, so those two methods match against the last expression passed
    ''' there.
    ''' </summary>
    Private lastSearchExpression As String

    ''' <summary>
    ''' One cache entry: the reply bytes, the time they were stored and the HTTP status. Error
    ''' replies are stored as well, so a failing URL is answered from the cache with the same status
    ''' until the entry expires.
    ''' </summary>
    Private Structure URLCacheStructure
        Public Content() As Byte
        Public CreateTime As DateTime
        Public Status As HttpStatusCode
    End Structure
    ''' <summary>
    ''' Cache lifetime in minutes, compared with DateDiff in FetchUrl. An entry is served while
    ''' fewer than this many minutes have passed since it was stored.
    ''' </summary>
    Const CACHE_LIVE_TIME_MIN As Integer = 5

    Public Sub New(ByVal defaultDb As String, ByVal server As String, ByVal [user] As String, ByVal [password] As String)
        serverUrl = server
        Me.selectedSource = defaultDb
        Me.numberOfIndicatorsToEvaluate = 100
        tokenizer = New EViewsEdx.JsonReader()
        parser = New WorldBankParser(tokenizer)
        WorldBankApi.serverUrl = server
        wbp = parser
    End Sub

    ''' <summary>
    ''' After Close, parser and tokenizer are Nothing, so any later call on this instance that reads
    ''' or fetches fails with a NullReferenceException.
    ''' </summary>
    Public Sub Close() Implements IDatabase.Close
        Me.parser = Nothing
        Me.tokenizer.Detach()
        Me.tokenizer = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the source name, which SetSourceId may have changed since construction.
    ''' </summary>
    Public Function GetSource() As String Implements IDatabase.GetSource
        Return selectedSource
    End Function

    ' This method does nothing. It is never called in this program unless EViews tries to 
    ' write the source out to a workfile.
    Public Sub SetAttributes(ByVal attr As Object) Implements IDatabase.SetAttributes
    End Sub

    ''' <summary>
    ''' Write, copy, delete and rename requests are accepted and discarded, so EViews sees no error
    ''' and nothing reaches the server.
    ''' </summary>
    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObject
    End Sub

    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As EViewsEdx.WriteType) Implements EViewsEdx.IDatabase.WriteObjects
    End Sub

    Public Sub BeginWrite(ByVal label As String) Implements EViewsEdx.IDatabase.BeginWrite
    End Sub

    Public Sub EndWrite(ByVal reserved As Integer) Implements EViewsEdx.IDatabase.EndWrite
    End Sub

    Public Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False) Implements EViewsEdx.IDatabase.CopyObject
    End Sub

    Public Sub DeleteObject(ByVal objectId As String) Implements EViewsEdx.IDatabase.DeleteObject
    End Sub

    ' A call to ReadObject() requires us to raise an exception if we cannot 
    ' fetch the data successfully. Returning failure is not appropriate here --
    ' if we return nothing then the display will think that the object does not
    ' contain anything.
    '
    ' We first read the header of the series to find out how many observations
    ' exist, then fetch all of them and read the series from the cache.
    Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObject
        ' An object id has the form "country/indicator", optionally followed by "?frequency=X".
        ' For example, "US/SP.POP.TOTL" gives strFreq = "US" and objectId = "SP.POP.TOTL".
        Dim baseUrl As String = "https://" & serverUrl
        Dim strFreq As String = Nothing
        Dim pageInfo As WorldBankPageInfo = Nothing
        Dim initialObjectId As String = objectId
        Dim s As String = "?"
        Dim i As Integer

        ' The split is at the last slash. Without a slash, strFreq stays Nothing, which
        ' concatenates as an empty string in the URL.
        i = objectId.LastIndexOf("/")
        If i >= 0 Then
            strFreq = Left(objectId, i)

            objectId = Right(objectId, objectId.Length - i - 1)
        End If

        Dim url As String
        Dim f = "format=json"
        ' An id that already carries a "?frequency=" query needs "&" before the next parameter.
        ' "SP.POP.TOTL?frequency=Y" becomes
        ' ".../indicators/SP.POP.TOTL?frequency=Y&format=json&per_page=1&mrv=999999999".
        If objectId.ToLower.Contains("?frequency") Then s = "&"
        ' The first request asks for one row, because only the page header's total is used from
        ' it.
        url = baseUrl & "/countries/" & strFreq & "/indicators/" & objectId & s & f & "&per_page=1&mrv=999999999"

        Dim code As HttpStatusCode
        Dim content() As Byte = Nothing

        ' Every exception raised in this block, including the COMExceptions thrown inside it, is
        ' caught below and rethrown as "server returned unexpected content (...)" with the inner
        ' message in parentheses. The same wrapping is used throughout the class.
        Try
            ' FetchUrl returns False for a status of 400 or above, for a non-JSON success reply or
            ' for a short read. In the error branch, the parser tries to read the server's error
            ' reply so that its text can be shown.
            If FetchUrl(url, content, code, True) Then
                tokenizer.AttachToData(content)
                If Not parser.ReadHeaderInfo(pageInfo) Then
                    Throw New COMException("", -2147220491)
                End If
            Else
                tokenizer.AttachToData(content)
                Dim errcode As Integer
                Dim errtext As String = Nothing
                If Not parser.ReadErrorReply(errcode, errtext) Then
                    Throw New COMException("", -2147220491)
                Else
                    Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                End If
            End If
        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try

        ' When the header reports no rows, no second request is made. The parser is initialized
        ' for the "country/indicator" key, and the cache read still fills attr, vals and ids, so
        ' EViews receives an object rather than an exception.
        If pageInfo.total = 0 Then ' The series must not exist
            parser.InitAttributeValues(strFreq & "/" & objectId)
            parser.ReadSeriesFromCache(attr, vals, ids)
            Exit Sub
        Else ' The series exists; so fetch all observations
            ' The second request sets per_page to the total so that every row arrives on one page.
            ' For a frequency-qualified id, MRV is also limited to that total: a total of 64 adds
            ' "&MRV=64&per_page=64".
            If initialObjectId.ToLower.Contains("?frequency") Then f = f & "&MRV=" & pageInfo.total
            Dim perPageClause As String = "&per_page=" & pageInfo.total
            url = baseUrl & "/countries/" & strFreq & "/indicators/" & objectId & s & f & perPageClause

            Dim c2() As Byte = Nothing
            Try
                If FetchUrl(url, c2, code, True) Then
                    tokenizer.AttachToData(c2)
                    If Not parser.ReadIndicatorsDataReply() Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    End If
                Else
                    tokenizer.AttachToData(c2)
                    Dim errcode2 As Integer
                    Dim errtext2 As String = Nothing
                    If Not parser.ReadErrorReply(errcode2, errtext2) Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    Else
                        Throw New COMException("unable to fetch sources: " & errtext2, -2147219387)
                    End If
                End If
            Catch ex As Exception
                Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
            End Try
            ' Reads the values that ReadIndicatorsDataReply just stored into the parser, and
            ' returns them through the ByRef arguments.
            parser.ReadSeriesFromCache(attr, vals, ids)
        End If


    End Sub

    ' This function reads all countries into the server cache
    ' It is needed for manual searches.
    Public Sub ReadAllCountries()
        ' Loads the country list into the parser with a single request of up to 300 countries.
        ' SearchByAttributes calls it only when the parser reports no countries yet.
        Dim url As String = "https://" & serverUrl
        Dim hdr As String = "file_type=json"
        hdr = "per_page=300&format=json"
        Dim countryUrl As String = url & "/countries?" & hdr
        Dim code As HttpStatusCode
        Dim content() As Byte = Nothing
        Try
            If FetchUrl(countryUrl, content, code, True) Then
                tokenizer.AttachToData(content)
                ' The countries are filed under id 200000000, the same id that CacheCategoryInfo
                ' uses for the Countries node. The field pageNumber is passed along.
                If Not parser.ReadCountriesReply(200000000, pageNumber) Then
                    Throw New COMException("could not read server reply", -2147219387)
                End If
            Else
                tokenizer.AttachToData(content)
                Dim errcode As Integer
                Dim errtext As String = Nothing
                If Not parser.ReadErrorReply(errcode, errtext) Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                Else
                    Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                End If
            End If
        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches one page of up to 100 sources into the parser, which also receives wbsources.
    ''' SearchByBrowser passes Nothing for it.
    ''' </summary>
    Public Sub ReadAllSources(ByRef wbsources As ArrayList)
        Dim url As String = "https://" & serverUrl
        Dim sourcesUrl As String = url & "/sources?format=json&page=1&per_page=100"
        Dim code As HttpStatusCode
        Dim content() As Byte = Nothing
        Try
            If FetchUrl(sourcesUrl, content, code, True) Then
                tokenizer.AttachToData(content)
                If Not parser.ReadSourcesReply(0, wbsources) Then
                    Throw New COMException("could not read server reply", -2147219387)
                End If
            Else
                ' Unlike the other methods, this one attaches the error body only when there is
                ' one. If no readable error text is found, it falls through to a generic
                ' exception, so a failed fetch always throws.
                If Not content Is Nothing Then
                    tokenizer.AttachToData(content)
                    Dim errcode As Integer
                    Dim errtext As String = Nothing
                    If parser.ReadErrorReply(errcode, errtext) Then
                        Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                    End If
                End If
                Throw New COMException("server returned unexpected content", -2147219387)
            End If
        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try
    End Sub

    ' Fetches all indicators available to the API.
    Public Sub ReadAllIndicators()
        ' Fetches the complete indicator list in two requests (a header for the total, then one
        ' page of that size), or reads it from a file on disk when that file exists.
        Dim baseUrl As String = "https://" & serverUrl
        Dim strFreq As String = Nothing
        Dim pageInfo As WorldBankPageInfo = Nothing
        Dim url As String
        Dim f = "format=json"

        url = baseUrl & "/indicators?" & f & "&per_page=1"
        Dim code As HttpStatusCode
        Dim content() As Byte = Nothing
        Dim content2() As Byte = Nothing

        Try
            ' When the file exists, its bytes are parsed with no age check and the server is not
            ' contacted.
            If System.IO.File.Exists("c:\temp\all_indicators.json") Then
                content2 = System.IO.File.ReadAllBytes("c:\temp\all_indicators.json")
            Else
                If FetchUrl(url, content, code, True) Then
                    tokenizer.AttachToData(content)
                    If Not parser.ReadHeaderInfo(pageInfo) Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    End If
                Else
                    tokenizer.AttachToData(content)
                    Dim errcode As Integer
                    Dim errtext As String = Nothing
                    If Not parser.ReadErrorReply(errcode, errtext) Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    Else
                        Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                    End If
                End If

                ' The second request sets per_page to the header total so that the whole list
                ' arrives in one reply.
                url = baseUrl & "/indicators?" & f & "&per_page=" & pageInfo.total
                ' Only the failure case is handled here; on success, content2 falls through to the
                ' shared parse below.
                If Not FetchUrl(url, content2, code, True) Then
                    tokenizer.AttachToData(content2)
                    Dim errcode As Integer
                    Dim errtext As String = Nothing
                    If Not parser.ReadErrorReply(errcode, errtext) Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    Else
                        Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                    End If
                End If
            End If

            tokenizer.AttachToData(content2)
            If Not parser.ReadAllIndicatorsReply() Then
                Throw New COMException("server returned unexpected content", -2147219387)
            End If

            ' The parsed bytes are written back to the file on every successful parse, including
            ' when they were just read from it. An error while writing is turned into the
            ' COMException by the catch below.
            System.IO.File.WriteAllBytes("c:\temp\all_indicators.json", content2)

        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches up to 5000 indicators of one source in a single page. The parser then filters them
    ''' by searchExpression and files the results under categoryId; the Search node uses this
    ''' through FindIndicatorsInSource.
    ''' </summary>
    Public Sub PerformManualSearchOfIndicators(ByVal categoryId As Integer, ByVal sourceId As Integer, ByVal searchExpression As String)
        Dim url As String = "https://" & serverUrl
        Dim sourceUrl As String = url & "/source/" & sourceId & "/indicators?format=json&per_page=5000"

        Dim code As HttpStatusCode
        Dim content() As Byte = Nothing
        Try
            If FetchUrl(sourceUrl, content, code, True) Then
                tokenizer.AttachToData(content)
                If Not parser.ReadIndicatorsBySourceReply(categoryId, sourceId, searchExpression) Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                End If
            Else
                tokenizer.AttachToData(content)
                Dim errcode As Integer
                Dim errtext As String = Nothing
                If Not parser.ReadErrorReply(errcode, errtext) Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                Else
                    Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                End If
            End If
        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try
    End Sub

    Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObjects
    End Sub


    ' The metaserver calls this function to get the object attributes, which can be blank if there is no information on the server
    ' The object ID can be include frequency information if desired
    Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements EViewsEdx.IDatabase.ReadObjectAttributes
        ' The realtime value is only a placeholder argument, and attr is left untouched when the
        ' server reports no rows for the id.
        Dim realtime As DateTime
        ReadObjectAttributesCore(objectId, destFreqInfo, attr, realtime)
    End Sub

    ''' <summary>
    ''' Two-step attribute read that mirrors ReadObject. Because objectId is passed ByRef, the
    ''' caller's variable is cut down to the part after the last slash. Me.countryId is also
    ''' updated, and an id without a slash reuses the countryId left by an earlier call.
    ''' </summary>
    Private Sub ReadObjectAttributesCore(ByRef objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef realtime As DateTime)
        Dim s As String = "?"
        Dim url As String = "https://" & serverUrl
        Dim pageInfo As WorldBankPageInfo = Nothing

        Dim i As Integer = objectId.LastIndexOf("/")
        ' The separator is chosen from the whole id before the split. The "?frequency=" query
        ' stays on the indicator part, so the result is the same.
        If objectId.ToLower.Contains("?frequency") Then s = "&"

        If i >= 0 Then
            Me.countryId = Left(objectId, i)

            objectId = Right(objectId, objectId.Length - i - 1)
        End If

        Dim url2 As String = url & "/countries/" & countryId & "/indicators/" & objectId & s & "format=json&per_page=1&mrv=999999999"
        Dim code As HttpStatusCode
        Dim content() As Byte = Nothing
        Try
            If FetchUrl(url2, content, code, True) Then
                tokenizer.AttachToData(content)
                If Not parser.ReadHeaderInfo(pageInfo) Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                End If
            Else
                tokenizer.AttachToData(content)
                Dim errcode As Integer
                Dim errtext As String = Nothing
                If Not parser.ReadErrorReply(errcode, errtext) Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                Else
                    Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                End If
            End If
        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try

        ' When there are no rows, the method returns without a second request or an attribute
        ' read.
        If pageInfo.total <= 0 Then Exit Sub


        ' Unlike ReadObject, this request always adds MRV equal to the total, whether or not the
        ' id is frequency-qualified.
        url2 = url & "/countries/" & countryId & "/indicators/" & objectId & s & "format=json&MRV=" & pageInfo.total & "&per_page=" & pageInfo.total
        Dim content2() As Byte = Nothing
        Try
            If FetchUrl(url2, content2, code, True) Then
                tokenizer.AttachToData(content2)
                If Not parser.ReadIndicatorsDataReply() Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                End If
            Else
                tokenizer.AttachToData(content2)
                Dim errcode As Integer
                Dim errtext As String = Nothing
                If Not parser.ReadErrorReply(errcode, errtext) Then
                    Throw New COMException("server returned unexpected content", -2147219387)
                Else
                    Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                End If
            End If
        Catch ex As Exception
            Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
        End Try

        ' Copies the attributes of the series just parsed into attr.
        parser.ReadSeriesAttributesFromCache(attr)
    End Sub

    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements EViewsEdx.IDatabase.RenameObject
    End Sub

    Public Function GetAttributes() As Object Implements EViewsEdx.IDatabase.GetAttributes
        Return Nothing
    End Function


    Public Function GetCommandIds() As Object Implements EViewsEdx.IDatabase.GetCommandIds
        Return Nothing
    End Function

    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements EViewsEdx.IDatabase.DoCommand
        Return Nothing
    End Function

    ' Function to start Browser Interface
    Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object Implements EViewsEdx.IDatabase.SearchByBrowser
        ' The browser looks the selected source up by name, so the source list is read first.
        ReadAllSources(Nothing)
        ' The browser looks the selected source up by name, so the source list is read first. The
        ' control receives this instance as its ICategorySource and opens at the saved startup
        ' node, or at the root when that is -1.
        Return New CategoryBrowserControl(Me, browserStartupCategory, True)
    End Function
    Public Sub SearchAbort() Implements EViewsEdx.IDatabase.SearchAbort
        ' Only the result cursor is cleared; allCountriesEnumerator keeps its state until the next
        ' search.
        searchEnumerator = Nothing
    End Sub

    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean) Implements EViewsEdx.IDatabase.ListObjectAttributes
    End Sub

    ''' <summary>
    ''' The steps run in this order: make sure countries are loaded, load the full indicator list,
    ''' position the country cursor on the first country, collect matches, keep the pairs that are
    ''' available, and expose them to SearchNext.
    ''' </summary>
    Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements EViewsEdx.IDatabase.SearchByAttributes
        lastSearchExpression = searchExpression

        Dim tmp As Integer = 0

        ' The count comes back through tmp. When it is zero, the countries are downloaded first.
        Me.allCountriesEnumerator = parser.GetCountriesEnumerator(tmp)
        If tmp = 0 Then
            Me.ReadAllCountries()
        End If

        Me.ReadAllIndicators()

        ' The enumerator is taken again after loading and advanced once, because SearchIndicators
        ' reads .Value on it before moving it.
        allCountriesEnumerator = parser.GetCountriesEnumerator(tmp)
        allCountriesEnumerator.MoveNext()

        Dim al As New ArrayList

        ' SearchIndicators returns only after both cursors are used up, and at that point it sets
        ' allCountriesEnumerator to Nothing. It throws once the match limit is passed.
        Me.SearchIndicators(searchExpression, al)

        Dim jsi As WorldBankSeriesInfo = Nothing

        Dim ht As New Hashtable
        For Each jsi In al
            ' Keeps a match only when WorldBankApi reports the indicator as available for that
            ' country. Each key, such as "US/SP.POP.TOTL", becomes the object id that SearchNext
            ' returns.
            If WorldBankApi.IsIndicatorAvailableForCountry(jsi.countryId, jsi.indicatorId) Then
                Dim search_key As String =
                    jsi.countryId & "/" & jsi.indicatorId
                ht.Add(search_key, jsi)
            End If
        Next

        ' With allCountriesEnumerator now Nothing, SearchNext takes its single-pass branch and
        ' reads the keys of this table.
        searchEnumerator = ht.GetEnumerator

    End Sub

    ' Get a list of all indicators matching the search string
    Public Function SearchIndicators(ByVal searchExpression As String, ByRef indicatorArrayList As ArrayList) As Boolean
        ' Matching uses lastSearchExpression, not the searchExpression argument, so the caller
        ' must set that field first. The VB Like operator is applied to lowercase text, so a
        ' pattern such as "us/sp.pop*" matches "us/sp.pop.totl".
        Dim likeStr As String = LCase(lastSearchExpression)
        Dim jsi As WorldBankSeriesInfo = Nothing

        ' Walks every cached series for each country in turn. When the inner cursor runs out, the
        ' outer one moves to the next country and the inner one is reset to its first entry. This
        ' continues until the countries run out.
        searchEnumerator = parser.GetCachedSeriesEnumerator(Nothing)

        While True
            If Not (searchEnumerator.MoveNext) Then
                If Not Me.allCountriesEnumerator Is Nothing Then
                    If Not allCountriesEnumerator.MoveNext Then
                        searchEnumerator = Nothing
                        Me.allCountriesEnumerator = Nothing
                        Return False ' No more results
                    Else
                        searchEnumerator.Reset()
                        searchEnumerator.MoveNext()
                    End If
                Else
                    Return False ' No more results
                End If
            End If

            jsi = searchEnumerator.Value
            ' allCountriesEnumerator must already point at a country, which SearchByAttributes
            ' ensures before calling.
            Dim cty As WorldBankCountryInfo = allCountriesEnumerator.Value

            Dim strBuff As String = LCase(cty.countryIso2Code & "/" & jsi.indicatorId)
            If strBuff Like likeStr Then
                ' Each match gets its own object, since one indicator matches in several countries.
                indicatorArrayList.Add(New WorldBankSeriesInfo With {.indicatorId = jsi.indicatorId, .indicatorDescr = jsi.indicatorName,
                    .indicatorFreq = jsi.indicatorFreq, .countryId = cty.countryIso2Code})
                ' The check runs after each add, so with the limit of 100 the exception comes when
                ' the 101st match is found.
                If indicatorArrayList.Count > Me.numberOfIndicatorsToEvaluate Then
                    Throw New COMException("Too many indicators returned.  Try a more specific search term.", -2147219468)
                End If
            End If
        End While

        Return True
    End Function

    ''' <summary>
    ''' The id arrives as text and is converted with CInt, so a non-numeric id throws. The method
    ''' returns True whenever it returns, because fetch failures surface as exceptions.
    ''' </summary>
    Public Function FindIndicatorsInSource(ByVal categoryId As Integer, ByVal sourceId As String, ByVal searchExpression As String) As Boolean
        Me.PerformManualSearchOfIndicators(categoryId, CInt(sourceId), searchExpression)
        Return True
    End Function


    ''' <summary>
    ''' Does no work and reports success.
    ''' </summary>
    Public Function FindIndicatorsInPage(ByVal categoryId As Integer, ByVal searchExpression As String) As Boolean
        Return True
    End Function

    'searchNext() is only called in auto search context
    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements EViewsEdx.IDatabase.SearchNext
        ' Has two modes. While allCountriesEnumerator is set, it walks the country-by-indicator
        ' pairs and returns those that match the pattern. Once that enumerator is Nothing, it
        ' returns every remaining entry of searchEnumerator, taking the object id from its key.
        Dim likeStr As String = LCase(Me.lastSearchExpression)
        Dim jsi As WorldBankSeriesInfo = Nothing

        While True
            If Not (searchEnumerator.MoveNext) Then
                If Not Me.allCountriesEnumerator Is Nothing Then
                    If Not allCountriesEnumerator.MoveNext Then
                        searchEnumerator = Nothing
                        Me.allCountriesEnumerator = Nothing
                        Return False ' No more results
                    Else
                        searchEnumerator.Reset()
                        searchEnumerator.MoveNext()
                    End If
                Else
                    Return False ' No more results
                End If
            End If

            jsi = searchEnumerator.Value

            If Not allCountriesEnumerator Is Nothing Then

                Dim cty As WorldBankCountryInfo = allCountriesEnumerator.Value

                Dim strBuff As String = LCase(cty.countryIso2Code & "/" & jsi.indicatorId)
                ' A matching pair is returned with a five-row by two-column attribute array. Only
                ' the name, description and frequency rows are filled, and rows 3 and 4 stay
                ' Nothing.
                If strBuff Like likeStr Then
                    ' Check for a match on the indicator name
                    objectId = cty.countryIso2Code & "/" & jsi.indicatorId
                    attr = New Object(4, 1) {}

                    attr(0, 0) = "name"
                    attr(0, 1) = cty.countryIso2Code & "/" & jsi.indicatorId
                    attr(1, 0) = "description"
                    attr(1, 1) = jsi.indicatorDescr
                    attr(2, 0) = "freq"
                    attr(2, 1) = jsi.indicatorFreq
                    Return True
                End If
            Else
                ' In this mode the key is already "country/indicator", while the name attribute
                ' holds just the indicator id.
                objectId = searchEnumerator.Key
                jsi = searchEnumerator.Value

                attr = New Object(4, 1) {}

                attr(0, 0) = "name"
                attr(0, 1) = jsi.indicatorId
                attr(1, 0) = "description"
                attr(1, 1) = jsi.indicatorDescr
                attr(2, 0) = "freq"
                attr(2, 1) = jsi.indicatorFreq
                Return True
            End If
        End While
        Return True
    End Function

    ' Wrapper for Uri.EscapeDataString
    ' The apostrophe is escaped as well to avoid a potential syntax error
    ' from either Eviews or the server.
    Private Function EscapeParameterValue(ByVal val As String) As String
        ' The apostrophe is replaced with Uri.HexEscape(Chr(39)), which is "%27", so "it's" comes
        ' out as "it%27s". A Nothing value is returned as Nothing.
        If val Is Nothing Then Return val
        val = Uri.EscapeDataString(val)
        val = Replace(val, "'", Uri.HexEscape(Chr(39)))
        Return val
    End Function

    ' Utility function for escaping an array of parameter values (such as countries and indicators)
    Private Function EscapeParameterValues(ByVal vals() As String) As String()
        Dim i As Integer
        ' The array is changed in place and the same array is returned, so the caller's array also
        ' holds the escaped values afterwards.
        If vals Is Nothing Then Return vals

        For i = 0 To vals.Count - 1
            vals(i) = EscapeParameterValue(vals(i))
        Next
        Return vals
    End Function


    ' Utility function used to retrieve URL contents to byte array. Returns true if status code < 400 and no error occurs
    ' Also ensures the content-type is application/json if requireJsonContent is set to true (the default)
    ' Returns false if status code is invalid or if the content could not be read.
    Public Overloads Shared Function FetchUrl(ByVal url As String, ByRef content() As Byte, ByRef status As HttpStatusCode, Optional ByVal requireJsonContent As Boolean = True) As Boolean

        ' First check cache
        If mhtURLCache.ContainsKey(url) Then
            ' The cache is Shared, so all instances use it. Its keys are the exact URL strings, so
            ' the same query with its parameters in a different order is a separate entry.
            Dim cacheStruct As URLCacheStructure = mhtURLCache(url)
            ' Cached replies are served for up to CACHE_LIVE_TIME_MIN minutes with the status they
            ' came with and no network request. An older entry is removed, so the download below
            ' replaces it.
            If DateDiff(DateInterval.Minute, cacheStruct.CreateTime, Now()) < CACHE_LIVE_TIME_MIN Then
                ' Callers receive the stored array itself, not a copy.
                content = cacheStruct.Content
                status = cacheStruct.Status
                Return status < HttpStatusCode.BadRequest
            Else
                ' Need to expire the current URL
                mhtURLCache.Remove(url)
            End If
        End If

        ' Proceed to download contents
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ' The SecurityProtocol assignment just above is a process-wide setting, and it limits
        ' every later connection to TLS 1.2.
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        Dim response As HttpWebResponse = Nothing

        Try
            response = CType(request.GetResponse(), HttpWebResponse)

        Catch exception As WebException
            ' An HTTP error status comes as a WebException that carries a response, which is used
            ' so that the server's error body can be read. A network failure with no response is
            ' rethrown, and the callers' Catch blocks wrap it.
            If exception.Response IsNot Nothing Then
                response = CType(exception.Response, HttpWebResponse)
            Else
                Throw exception
            End If

        End Try
        status = response.StatusCode
        ' The response is closed on every way out, or its connection stays taken.
        Dim readStream As Stream = response.GetResponseStream()

        ' Because of OrElse, error statuses are always read and the content-type test is skipped
        ' for them. A success reply is read only when its content type starts with
        ' "application/json" (so "application/json; charset=utf-8" passes) or when
        ' requireJsonContent is False. Otherwise content is left as passed in and nothing is
        ' cached.
        If status >= HttpStatusCode.BadRequest OrElse (Left(request.GetResponse().ContentType, 16) = "application/json" Or Not requireJsonContent) Then
            ' ContentLength is -1 when the reply has no length header, which selects the
            ' growing-buffer branch below.
            Dim length As Integer = CInt(response.ContentLength)

            Const START_LENGTH As Integer = 4000
            If length >= 0 Then
                ' A length of 0 gives an empty array and skips the loop.
                ReDim content(length - 1)
                ' Read the whole content in a single pass
                Dim Readed As Integer = 0
                Dim readresult As Integer
                While Readed < length
                    readresult = readStream.Read(content, Readed, length - Readed)
                    ' The stream ended before the announced length, so the partial content is
                    ' returned with False and is not cached.
                    If readresult = 0 Then response.Close() : Return False
                    Readed += readresult
                End While

            Else
                ' The buffer starts at 4000 bytes and doubles whenever it fills. For a 9000-byte
                ' body it grows 4000 → 8000 → 16000, and the final trim leaves 9000 bytes; an
                ' empty body trims to an empty array.
                length = START_LENGTH

                ReDim content(length - 1)

                ' read all the content
                Dim Readed As Integer = 0
                Dim readresult As Integer
                While Readed < length
                    readresult = readStream.Read(content, Readed, length - Readed)
                    If readresult = 0 Then Exit While
                    Readed += readresult

                    ' allocate bigger buffer if all room is used
                    If Readed = length Then
                        ReDim Preserve content(length * 2 - 1)
                        length *= 2
                    End If
                End While

                ReDim Preserve content(Readed - 1)
            End If

            response.Close()
            ' Fetch was successful; update cache
            Dim newCacheItem As New URLCacheStructure With {
                .Content = content,
                .CreateTime = Now(),
                .Status = status
            }
            ' Reaching this line means any old entry for the URL was removed above, so the key is
            ' new. Error replies are stored too.
            mhtURLCache.Add(url, newCacheItem)

            ' Returns True only for statuses below 400, both here and on a cache hit.
            Return status < HttpStatusCode.BadRequest
        End If
        response.Close()
        Return False
    End Function

    Private Sub ParseSortOrder(ByRef SortOrderCriteria As String, ByVal sortOrderText As String)
    End Sub

    ' If a category is not loaded then parse it into the the WBParser
    ' Returns the actual category ID being used. This may differ from the requested category ID depending
    ' on what is loaded. Notably, a negative category ID selects the top-level category.
    Public Function CacheCategoryInfo(ByVal categoryId As Integer, ByVal pageNumber As Integer, ByVal filterTags() As String, ByVal searchText As String, ByVal sortOrderText As String, ByRef worldBankPageInfo As WorldBankPageInfo) As Integer
        ' Category ids are grouped in fixed ranges that this method tests: 900000000 is the root,
        ' 100000000 is the source's indicators, 200000000 and 800000000 are country lists,
        ' 300000000 is search, 400000000 is the topics node, and the open ranges above 200000000,
        ' 400000000, 600000000 and 800000000 are single country, indicator, topic and region
        ' nodes.
        Dim catstate As Integer
        catstate = parser.GetCategoryState(categoryId)
        ' Loads when the parser reports a state of 0 or less. It also loads every time for
        ' 100000000, 300000000 and 400000000, and for ids strictly inside the 200000000, 400000000
        ' and 600000000 ranges; the other ids depend on the state alone.
        If catstate <= 0 Or categoryId = 400000000 Or categoryId = 300000000 Or categoryId = 100000000 Or (categoryId > 400000000 And categoryId < 500000000) Or (categoryId > 600000000 And categoryId < 700000000) Or (categoryId > 200000000 And categoryId < 300000000) Then
            Dim url As String = "https://" & serverUrl
            Dim strHdr As String = "file_type=json"

            ' A negative id selects the root, which is why the returned id can differ from the
            ' requested one.
            If categoryId < 0 Then categoryId = 900000000
            If categoryId = 100000000 Then
                Dim WBSourceId As Integer
                ' The source name is turned into the API's numeric id, and the listing is paged
                ' with PER_PAGE and the pageNumber parameter.
                WBSourceId = parser.GetSourceId(selectedSource)
                'We are getting all indicators in a source
                Dim sourceUrl As String = url & "/source/" & WBSourceId & "/indicators?format=json&per_page=" & PER_PAGE & "&page=" & pageNumber
                Dim code As HttpStatusCode
                Dim content() As Byte = Nothing
                Try
                    If FetchUrl(sourceUrl, content, code, True) Then
                        tokenizer.AttachToData(content)
                        If Not parser.ReadIndicatorsReply(categoryId, WBSourceId, sourceUrl, 0, worldBankPageInfo, False, Nothing, False, True) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        End If
                    Else
                        tokenizer.AttachToData(content)
                        Dim errcode As Integer
                        Dim errtext As String = Nothing
                        If Not parser.ReadErrorReply(errcode, errtext) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        Else
                            Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                        End If
                    End If
                Catch ex As Exception
                    Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                End Try
            ElseIf categoryId = 200000000 Or categoryId = 800000000 Then
                ' Both country-list ids load the same single-page list of up to 350 countries,
                ' which the parser files under the requested id.
                parser.AddCategory(categoryId, "Countries", -1)
                strHdr = "per_page=350&format=json"  'Around 300 countries as of July 2022
                Dim countryUrl As String = url & "/countries?" & strHdr
                Dim code As HttpStatusCode
                Dim content() As Byte = Nothing
                Try
                    If FetchUrl(countryUrl, content, code, True) Then
                        tokenizer.AttachToData(content)
                        If Not parser.ReadCountriesReply(categoryId, pageNumber) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        End If
                    Else
                        tokenizer.AttachToData(content)
                        Dim errcode As Integer
                        Dim errtext As String = Nothing
                        If Not parser.ReadErrorReply(errcode, errtext) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        Else
                            Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                        End If
                    End If
                Catch ex As Exception
                    Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                End Try
            ElseIf (categoryId > 200000000 And categoryId < 300000000) Or (categoryId > 800000000 And categoryId < 900000000) Then ' screen for indicators in a specific country
                ' The node's link, as stored by the parser, is taken as the country code. With a
                ' source selected, the node's old children are cleared and one page of the
                ' source's indicators is listed, which the parser restricts to this country.
                Me.countryId = Me.GetCategoryLink(categoryId)
                If Me.selectedSource.Length > 0 Then
                    parser.ClearChildSeries(categoryId)
                    parser.ClearChildCategories(categoryId)
                    Dim sourceUrl As String = url & "/source/" & parser.GetSourceId(selectedSource) & "/indicators?format=json&per_page=" & PER_PAGE & "&page=" & pageNumber
                    Dim code As HttpStatusCode
                    Dim content() As Byte = Nothing
                    Try
                        If FetchUrl(sourceUrl, content, code, True) Then
                            tokenizer.AttachToData(content)
                            If Not parser.ReadIndicatorsReply(categoryId, parser.GetSourceId(selectedSource), sourceUrl, 0, worldBankPageInfo, True, countryId, False, False) Then
                                Throw New COMException("server returned unexpected content", -2147219387)
                            End If
                        Else
                            tokenizer.AttachToData(content)
                            Dim errcode As Integer
                            Dim errtext As String = Nothing
                            If Not parser.ReadErrorReply(errcode, errtext) Then
                                Throw New COMException("server returned unexpected content", -2147219387)
                            Else
                                Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                            End If
                        End If
                    Catch ex As Exception
                        Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                    End Try
                Else
                    ' The user wants to see the country overview; download the overview categories
                    Dim topicsUrl As String = url & "/topics?format=json&per_page=1000"
                    Dim code As HttpStatusCode
                    Dim content() As Byte = Nothing
                    Try
                        If FetchUrl(topicsUrl, content, code, True) Then
                            tokenizer.AttachToData(content)
                            If Not parser.ReadTopicsReply(categoryId, parser.GetSourceId(selectedSource), False) Then
                                Throw New COMException("server returned unexpected content", -2147219387)
                            End If
                        Else
                            tokenizer.AttachToData(content)
                            Dim errcode As Integer
                            Dim errtext As String = Nothing
                            If Not parser.ReadErrorReply(errcode, errtext) Then
                                Throw New COMException("server returned unexpected content", -2147219387)
                            Else
                                Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                            End If
                        End If
                    Catch ex As Exception
                        Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                    End Try
                End If
            ElseIf categoryId = 300000000 Then
                parser.ClearChildSeries(categoryId)
                parser.ClearChildCategories(categoryId)
                ' When the parser reports a negative state for 500000000, the root is built first
                ' by a recursive call. That call takes the 900000000 branch, so the recursion goes
                ' only one level deep.
                If Not parser.GetCategoryState(500000000) >= 0 Then
                    CacheCategoryInfo(900000000, pageNumber, Nothing, Nothing, Nothing, worldBankPageInfo)
                End If
                parser.AddCategory(categoryId, "Search", 500000000)
                Dim strSearchText As String = Nothing
                ' The search text is matched against indicator names as typed. Nothing or an
                ' empty string loads no results.
                strSearchText = searchText
                ' Len of Nothing is 0, so both Nothing and "" skip the search, as the comment
                ' above says.
                If Len(strSearchText) > 0 Then ' Load the results of the search automatically
                    ' A False result would redirect the caller to the root node.
                    If Not Me.FindIndicatorsInSource(categoryId, parser.GetSourceId(selectedSource), strSearchText) Then
                        categoryId = 900000000
                    End If
                End If
            ElseIf categoryId = 400000000 Then
                ' countryId is cleared here so that later topic-node requests pass no country to
                ' the parser. The source's indicators are fetched in one page of up to 5000.
                parser.ClearChildCategories(categoryId)
                Me.countryId = Nothing
                Dim sourceUrl As String = url & "/source/" & parser.GetSourceId(selectedSource) & "/indicators?format=json&per_page=5000"
                Dim code As HttpStatusCode
                Dim content() As Byte = Nothing
                Try
                    If FetchUrl(sourceUrl, content, code, True) Then
                        tokenizer.AttachToData(content)
                        If Not parser.ReadIndicatorsReply(categoryId, parser.GetSourceId(selectedSource), sourceUrl, 0, worldBankPageInfo, False, Nothing, True, False) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        End If
                    Else
                        tokenizer.AttachToData(content)
                        Dim errcode As Integer
                        Dim errtext As String = Nothing
                        If Not parser.ReadErrorReply(errcode, errtext) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        Else
                            Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                        End If
                    End If
                Catch ex As Exception
                    Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                End Try
            ElseIf categoryId > 400000000 And categoryId < 500000000 Then
                Dim OriginalCategoryId As Integer = categoryId
                Dim IndicatorId As String = Me.GetCategoryLink(categoryId)
                ' An indicator node is read across all countries in two requests: a one-row header
                ' for the total, then a page of that size. Both use mrnev=1.
                Dim sourceUrl As String = url & "/country/all/indicator/" & IndicatorId & "?mrnev=1&format=json&per_page=1"
                Dim code As HttpStatusCode
                Dim content() As Byte = Nothing
                Try
                    If FetchUrl(sourceUrl, content, code, True) Then
                        tokenizer.AttachToData(content)
                        If Not parser.ReadHeaderInfo(worldBankPageInfo) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        End If
                    Else
                        tokenizer.AttachToData(content)
                        Dim errcode As Integer
                        Dim errtext As String = Nothing
                        If Not parser.ReadErrorReply(errcode, errtext) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        Else
                            Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                        End If
                    End If
                Catch ex As Exception
                    Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                End Try
                sourceUrl = url & "/country/all/indicator/" & IndicatorId & "?mrnev=1&format=json&per_page=" & worldBankPageInfo.total
                Dim content2() As Byte = Nothing
                ' This second fetch is outside a Try block, so its exceptions reach the caller
                ' with their own messages instead of the wrapped text.
                If FetchUrl(sourceUrl, content2, code, True) Then
                    tokenizer.AttachToData(content2)
                    Dim jsis As New ArrayList
                    If Not parser.ReadIndicatorsDataReply(categoryId, worldBankPageInfo, jsis) Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    End If
                Else
                    tokenizer.AttachToData(content2)
                    Dim errcode As Integer
                    Dim errtext As String = Nothing
                    If Not parser.ReadErrorReply(errcode, errtext) Then
                        Throw New COMException("server returned unexpected content", -2147219387)
                    Else
                        Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                    End If
                End If
            ElseIf categoryId > 600000000 And categoryId < 700000000 Then
                Dim originalCategoryId As Integer = categoryId
                Dim indicatorId As String = Me.GetCategoryLink(categoryId)

                Dim WBSourceId As String = parser.GetSourceId(selectedSource)
                ' The node's link is a topic id. It is converted with CInt for the parser, so a
                ' non-numeric link throws, and the catch below wraps that exception. Me.countryId,
                ' if set, restricts the listing.
                Dim sourceUrl As String = url & "/topic/" & indicatorId & "/indicator?format=json&per_page=" & PER_PAGE & "&page=" & pageNumber
                Dim code As HttpStatusCode
                Dim content() As Byte = Nothing
                Try
                    If FetchUrl(sourceUrl, content, code, True) Then
                        tokenizer.AttachToData(content)
                        If Not parser.ReadIndicatorsReply(categoryId, WBSourceId, sourceUrl, CInt(indicatorId), worldBankPageInfo, False, Me.countryId, False, False) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        End If
                    Else
                        tokenizer.AttachToData(content)
                        Dim errcode As Integer
                        Dim errtext As String = Nothing
                        If Not parser.ReadErrorReply(errcode, errtext) Then
                            Throw New COMException("server returned unexpected content", -2147219387)
                        Else
                            Throw New COMException("unable to fetch sources: " & errtext, -2147219387)
                        End If
                    End If
                Catch ex As Exception
                    Throw New COMException("server returned unexpected content (" & ex.Message & ")", -2147219387)
                End Try


            ElseIf categoryId = 900000000 Then
                ' The root always exists, but its five child nodes are added only when a source is
                ' selected.
                parser.AddCategory(categoryId, "World Bank", -1)
                If selectedSource.Length > 0 Then
                    parser.AddCategory(100000000, "Indicators", categoryId)
                    parser.AddCategory(200000000, "Countries", categoryId)
                    parser.AddCategory(300000000, "Search", categoryId)
                    parser.AddCategory(400000000, "Topics", categoryId)
                    parser.AddCategory(800000000, "Regions and Income Levels", categoryId)
                End If
            End If
            ' The state is recorded for the id actually served, which may be the root after the
            ' negative-id or search fallbacks.
            parser.SetCategoryState(categoryId, 0)
        End If

        Return categoryId
    End Function

    Public Function GetCategoryParent(ByVal categoryId As Integer) As String Implements EViewsEdx.IDatabase.GetCategoryParent
        Return parser.GetCategoryParent(categoryId)
    End Function

    Public Function GetCategoryLocation(ByVal categoryId As Integer) As String Implements EViewsEdx.IDatabase.GetCategoryLocation
        Return parser.GetCategoryLocation(categoryId)
    End Function

    Public Function GetWorldBankGroupInfo(ByVal tagGroupId As String) As WorldBankTagGroupInfo
        Return WorldBankParser.TagGroupLookup(tagGroupId)
    End Function

    Public Sub DownloadCategoryContent(ByVal categoryId As Integer) Implements CategoryBrowserControl.ICategorySource.DownloadCategoryContent

    End Sub
    Public Sub FlushChildSeries() Implements CategoryBrowserControl.ICategorySource.FlushChildSeries
        parser.FlushChildSeries()
    End Sub
    Public Sub SetSourceId(ByVal sourceText As String)
        selectedSource = sourceText
    End Sub
    Public Function GetCategoryDescription(ByVal categoryId As Integer, ByRef parentId As Integer) As String Implements CategoryBrowserControl.ICategorySource.GetCategoryDescription
        Return parser.GetCategoryDescription(categoryId, parentId)
    End Function
    Public Function GetCategoryInfo(ByVal categoryId As Integer, ByVal filterTags() As String, ByVal searchText As String, ByVal sortOrderText As String, ByRef pageNumber As Integer, ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, ByRef childIds() As Integer, ByRef childDescriptions() As String, ByRef childSeriesNames() As String, ByRef childSeriesDescriptions() As String, ByRef totalPages As Integer, ByRef childSeriesAvailable() As Boolean, ByVal ownerWindow As CategoryBrowserControl) As Integer Implements CategoryBrowserControl.ICategorySource.GetCategoryInfo
        ' The owner window is handed to the parser before any loading. Only branches that read a
        ' page header or a paged reply set pageInfo; for the others, the caller's pageNumber and
        ' totalPages are left for the parser call below.
        parser.SetOwnerWindow(ownerWindow)
        Dim pageInfo As WorldBankPageInfo = Nothing
        ' The returned id replaces the requested one, so the parser describes the node that was
        ' actually loaded.
        categoryId = CacheCategoryInfo(categoryId, pageNumber, filterTags, searchText, sortOrderText, pageInfo)

        If Not pageInfo Is Nothing Then
            ' The parser's page number is converted with CInt before it is passed back to the
            ' browser.
            pageNumber = CInt(pageInfo.pageNumber)
            totalPages = pageInfo.pages
        End If
        parser.GetCategoryInfo(categoryId, parentId, description, categoryPath, pageNumber, childIds, childDescriptions, childSeriesNames, childSeriesDescriptions, totalPages, childSeriesAvailable)
        Return categoryId
    End Function
    Public Function GetCategoryLink(ByVal categoryId As Integer) As String Implements CategoryBrowserControl.ICategorySource.GetCategoryLink
        Return parser.GetCategoryLink(categoryId)
    End Function
    Public Function GetCategoryTags(ByVal categoryId As Integer, ByVal activeTags() As String, ByRef tagIds As System.Collections.ArrayList) As Boolean Implements CategoryBrowserControl.ICategorySource.GetCategoryTags
        Return False
    End Function
    Public Function GetCategoryUpdateInfo(ByVal categoryId As Integer, ByRef updates() As String) As Boolean Implements CategoryBrowserControl.ICategorySource.GetCategoryUpdateInfo
        Return False
    End Function
    Public Function GetSeriesCategories(ByVal seriesid As String, ByRef categoryIds As ArrayList) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesCategories
        Return False
    End Function
    Public Function GetSeriesRelease(ByVal seriesid As String, ByRef releaseId As Integer) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesRelease
        Return False
    End Function
    Public Function GetSeriesTags(ByVal seriesId As String, ByRef tagIds As System.Collections.ArrayList) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesTags
        Return False
    End Function
    Public Function GetSeriesUpdateInfo(ByVal seriesId As String, ByRef updates() As String) As Boolean Implements CategoryBrowserControl.ICategorySource.GetSeriesUpdateInfo
        Return False
    End Function
    Public Function GetTagDescription(ByVal tagid As String) As String Implements CategoryBrowserControl.ICategorySource.GetTagDescription
        Return Nothing
    End Function
    Public Function GetTagGroupContents(ByVal tagGroupId As String, ByVal itemLimit As Integer, ByRef limitExceeded As Boolean, ByVal requiredItem As String) As String() Implements CategoryBrowserControl.ICategorySource.GetTagGroupContents
        Return Nothing
    End Function
    Public Function GetTagGroupId(ByVal tagid As String) As String Implements CategoryBrowserControl.ICategorySource.GetTagGroupId
        Return Nothing
    End Function
    Public Function GetTagGroupIds(ByVal forAddFilter As Boolean) As String() Implements CategoryBrowserControl.ICategorySource.GetTagGroupIds
        Return New String() {}
    End Function
    Public Function GetTagSiblings(ByVal tagId As String, ByRef tagGroupId As String, ByVal itemLimit As Integer, ByRef limitExceeded As Boolean, ByVal requiredItem As String) As String() Implements CategoryBrowserControl.ICategorySource.GetTagSiblings
        Return Nothing
    End Function
    Public Function GetTagGroupLabel(ByVal tagGroupId As String) As String Implements CategoryBrowserControl.ICategorySource.GetTagGroupLabel
        ' Returns Nothing when the parser's tag-group lookup finds nothing.
        Dim info As WorldBankTagGroupInfo = GetWorldBankGroupInfo(tagGroupId)
        If Not info Is Nothing Then
            Return info.tagGroupDescription
        Else
            Return Nothing
        End If
    End Function
    Public Sub PrepareJump(ByVal categoryId As Integer) Implements CategoryBrowserControl.ICategorySource.PrepareJump
    End Sub
    Public Sub SaveRealtime(ByVal realtime As DateTime) Implements CategoryBrowserControl.ICategorySource.SaveRealtime
    End Sub
    Public Sub SaveStartupCategory(ByVal categoryId As Integer) Implements CategoryBrowserControl.ICategorySource.SaveStartupCategory
        ' The id is kept so that the next SearchByBrowser opens the browser at this node.
        browserStartupCategory = categoryId
    End Sub
    Public Sub SetPageButtonEnabled(ByVal iNext As Integer, ByVal iPrevious As Integer) Implements CategoryBrowserControl.ICategorySource.SetPageButtonEnabled
    End Sub
    Public Sub SaveSearchText(ByVal searchText As String) Implements CategoryBrowserControl.ICategorySource.SaveSearchText
        ' Trim turns Nothing into an empty string.
        seriesSearchText = Trim(searchText)
    End Sub
    ' This procedure accepts a list of series IDs and translates them into a list of frequency-qualified ones.
    ' These series IDs are then used to build the enumerator over the selected series.
    Public Sub PrepareBrowserSelection(ByVal selectedIds() As String, Optional suffix() As String = Nothing) Implements CategoryBrowserControl.ICategorySource.PrepareBrowserSelection
        ' Each selected id is tried with every name in the Frequencies enum. A name is kept only
        ' when the attribute read reports that same frequency; "A" reported for "Y" also counts.
        ' Each try costs up to two requests, but repeats within five minutes come from the URL
        ' cache.
        Dim iFreqQualSeriesCounter As Integer = 0 'Integer to be used when incrementing through the size of our freqQualifiedSeriesArray
        ' The array starts with one slot per id. The first ReDim Preserve cuts it to one slot and
        ' each later one adds a slot, so two ids with three matches go 2 → 1 → 2 → 3. With no
        ' matches, it keeps its starting slots, all Nothing.
        Dim freqQualifiedSeriesArray(selectedIds.Count - 1) As String 'When we start, we want an array with as many elements as are in selectedIds

        For Each vSeriesId As String In selectedIds
            Dim SeriesId As String = Nothing
            Dim att As Object
            Dim realtime As DateTime
            att = New Object(4, 1) {}
            Dim frequencyNames As Array = [Enum].GetNames(GetType(Frequencies))
            SeriesId = vSeriesId

            For Each sF As String In frequencyNames
                Dim att2 As String = Nothing
                vSeriesId = SeriesId & "?frequency=" & sF
                ' Because objectId is ByRef, this call cuts vSeriesId down to the part after the
                ' last slash, so it is rebuilt from SeriesId at the top of each pass. It also
                ' updates Me.countryId.
                ReadObjectAttributesCore(vSeriesId, sF, att, realtime)
                ' Reads the "freq" attribute from the data the parser loaded most recently.
                parser.ReadAttributeValue("freq", att2)
                If sF = "Y" And att2 = "A" Then att2 = sF
                If sF = att2 Then 'certain indicator may have only a single frequence
                    ReDim Preserve freqQualifiedSeriesArray(iFreqQualSeriesCounter) 'Dim a new array with an extra element if we find a frequency qualified name
                    freqQualifiedSeriesArray(iFreqQualSeriesCounter) = SeriesId & "?frequency=" & sF 'Set the current element equal to the current series name with the frequency qualifier at the end
                    iFreqQualSeriesCounter = iFreqQualSeriesCounter + 1
                End If
            Next

        Next

        ' selectedIds is passed ByVal, so this assignment changes only the local reference, and
        ' the caller's array is untouched.
        selectedIds = freqQualifiedSeriesArray
        ' Replaces any earlier search cursor, so SearchNext now walks the frequency-qualified
        ' selection.
        Me.searchEnumerator = Me.parser.GetSelectedSeriesEnumerator(selectedIds)
    End Sub
    Public Sub SetPageNumber(ByVal categoryId As Integer, ByVal pageNo As Integer) Implements CategoryBrowserControl.ICategorySource.SetPageNumber
        ' Sets the page-number field and resets the node's state to 0.
        pageNumber = pageNo
        parser.SetCategoryState(categoryId, 0)
    End Sub

End Class
