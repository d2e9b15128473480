' Parses paged JSON replies from an indicator data service and keeps in-memory tables of
' categories, series, countries, aggregate regions and sources that a category browser then
' queries. Every reader advances one shared JsonReader through ReadToken, which leaves the token
' type in t and its value in val. Each method therefore starts where the previous one stopped, and
' callers look at the token a callee ended on. Reply readers read a header object into a
' WorldBankPageInfo and copy it onto a category with SetCategoryPageInformation. They then hand
' the following array to an element reader, which creates or re-parents WorldBankCategoryInfo
' entries under computed integer ids and WorldBankSeriesInfo entries under "country/indicator"
' keys. Single-series reads fill attribute and observation buffers that ReadSeriesFromCache later
' copies out. The progress helpers that place controls over the owner window need SetOwnerWindow
' to have run first.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports EViewsEdx


''' <summary>
''' ComVisible(False) keeps this class out of COM type export, so only managed callers can create or
''' use it.
''' </summary>
<ComVisible(False)>
Class WorldBankParser

    ''' <summary>
    ''' Token source shared by every reader in the class. Besides ReadToken, methods call its
    ''' SkipValue to pass over a whole value and its GetPosition to record where an element begins;
    ''' that position later becomes a series' sort key.
    ''' </summary>
    Private j As JsonReader
    ''' <summary>
    ''' Type of the last token read. Readers return with it still set, and callers such as
    ''' ReadHeaderInfo and the reply loops branch on the token a callee stopped at rather than
    ''' reading a fresh one.
    ''' </summary>
    Private t As JsonTokenType
    ''' <summary>
    ''' Value of the last token, for example a field name or a string. With Option Strict Off,
    ''' comparisons like val = "id" and conversions like CInt(val) are resolved late-bound at run
    ''' time, so a token of an unexpected kind fails there rather than at compile time.
    ''' </summary>
    Private val As Object = Nothing

    Public lastObjectType As String = Nothing
    Public lastErrorMessage As String = Nothing

    Private cachedSeriesId As String = Nothing

    ''' <summary>
    ''' Capacity of the two attribute arrays. -1 means not yet allocated; whichever of
    ''' InitAttributeValues or ReadIndicatorsDataInfo runs first allocates 50 slots.
    ''' </summary>
    Private seriesAttributeBufferSize As Integer = -1
    ''' <summary>
    ''' Attribute names and values are parallel arrays: slot i of the names pairs with slot i of the
    ''' values. Only the first seriesAttributeBufferCount slots are meaningful.
    ''' </summary>
    Private seriesAttributeBufferNames() As String
    Private seriesAttributeBufferVals() As Object
    ''' <summary>
    ''' Number of filled attribute slots. ReadIndicatorsDataInfo sets it to -1 while it rebuilds the
    ''' buffer, so only the attributes of the last element it read survive.
    ''' </summary>
    Private seriesAttributeBufferCount As Integer = -1

    ''' <summary>
    ''' Observation capacity. It stays -1 until ReadIndicatorsDataArray allocates 1000 slots on its
    ''' first element, and it doubles whenever the arrays are full.
    ''' </summary>
    Private seriesObsBufferSize As Integer = -1
    ''' <summary>
    ''' Observation dates and values are parallel arrays indexed by observation number, and
    ''' ReadSeriesFromCache copies them out in that order.
    ''' </summary>
    Private seriesObsBufferIds() As String = Nothing
    Private seriesObsBufferVals() As Double = Nothing
    ''' <summary>
    ''' Number of stored observations. It is -1 while ReadIndicatorsDataArray is filling the buffer,
    ''' the final count once the array closes, and 0 after InitAttributeValues.
    ''' </summary>
    Private seriesObsBufferCount As Integer = -1

    Public lastCategoryId As Integer
    ''' <summary>
    ''' Category table keyed by boxed Integer id. A missing key yields Nothing, and every lookup in
    ''' this class relies on that instead of checking Contains first.
    ''' </summary>
    Public cachedCategoryInfo As Hashtable = Nothing
    ''' <summary>
    ''' Series table keyed by text: "country/indicator" for data and per-country replies, or a bare
    ''' indicator id from ReadAllIndicatorsArray. Each value's parent field ties it to a category
    ''' id, and -1 detaches it.
    ''' </summary>
    Private cachedSeriesInfo As Hashtable = Nothing

    Private cachedIndicatorsInfo As Hashtable = Nothing

    ''' <summary>
    ''' Countries keyed by name, holding only entries that ReadCountriesArray did not classify as
    ''' aggregates. ReadIndicatorsDataInfo uses it to recover a missing country id from a country
    ''' name.
    ''' </summary>
    Private cachedCountriesInfo As Hashtable = Nothing
    ''' <summary>
    ''' Aggregate regions keyed by name. ReadCountriesArray fills it, and ReadCountriesReply numbers
    ''' its entries into categories.
    ''' </summary>
    Private cachedCountryRegions As Hashtable = Nothing


    ''' <summary>
    ''' Sources keyed by source name. ReadSourcesReply fills it and GetSourceId reads it.
    ''' </summary>
    Private cachedSourcesInfo As Hashtable = Nothing

    ''' <summary>
    ''' Browser control set by SetOwnerWindow. ShowProgressWindow, ShowProgressBar,
    ''' IncrementProgressBar and HideProgressBar dereference it without a Nothing check.
    ''' </summary>
    Private ownerWindow As CategoryBrowserControl = Nothing
    ''' <summary>
    ''' Separate progress form, created on the first ShowProgressWindow call and reused afterwards.
    ''' The window helpers do nothing while it is Nothing.
    ''' </summary>
    Private mfrmProgressBar As frmProgressBar

    ''' <summary>
    ''' Shared by every parser instance. InitializeTagGroupTable creates this list and the tag table
    ''' together on the first lookup.
    ''' </summary>
    Private Shared TagGroupTable As ArrayList = Nothing
    ''' <summary>
    ''' Shared tag table keyed by tag id, read by TagLookup.
    ''' </summary>
    Private Shared TagTable As Hashtable = Nothing

    ''' <summary>
    ''' Empty hook, called on a reader error token and on an inconsistent root in GetRootCategory.
    ''' Since it does nothing, execution continues and the caller's next token check decides the
    ''' outcome.
    ''' </summary>
    Public Sub DebugBreak()
    End Sub

    ''' <summary>
    ''' Keeps the reader for the parser's whole life and creates every cache table, so no lookup
    ''' meets a Nothing table.
    ''' </summary>
    Public Sub New(jsonReader As JsonReader)
        j = jsonReader
        cachedSeriesInfo = New Hashtable
        cachedCategoryInfo = New Hashtable
        cachedIndicatorsInfo = New Hashtable
        cachedCountriesInfo = New Hashtable
        cachedCountryRegions = New Hashtable
        cachedSourcesInfo = New Hashtable
    End Sub

    ''' <summary>
    ''' Resets only the series and category tables. Countries, regions and sources stay, so
    ''' country-id recovery and GetSourceId keep working after a reset.
    ''' </summary>
    Public Sub ClearCache()
        cachedSeriesInfo = New Hashtable
        cachedCategoryInfo = New Hashtable
    End Sub

    ''' <summary>
    ''' Advances the reader and records the token type and value in t and val. An error token is not
    ''' thrown: it stays in t and normally fails the caller's next type check, which then returns
    ''' False.
    ''' </summary>
    Private Sub ReadToken()
        t = j.ReadToken(val)
        If (t = JsonTokenType.JSON_ERROR) Then
            DebugBreak()
        End If
    End Sub

    ''' <summary>
    ''' Same as ReadToken but goes through the reader's PeekToken, again leaving the result in t and
    ''' val.
    ''' </summary>
    Private Sub PeekToken()
        t = j.PeekToken(val)
        If (t = JsonTokenType.JSON_ERROR) Then
            DebugBreak()
        End If
    End Sub

    ''' <summary>
    ''' Linear scan of the filled attribute slots. The loop does not stop on a match, so with
    ''' duplicate names the last one wins. When nothing matches, attrValue keeps whatever the caller
    ''' passed in.
    ''' </summary>
    Public Sub ReadAttributeValue(attribute As String, ByRef attrValue As String)
        Dim i As Integer

        For i = 0 To seriesAttributeBufferCount - 1
            If seriesAttributeBufferNames(i) = attribute Then
                attrValue = CStr(seriesAttributeBufferVals(i))
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Fills slots 0 to 4 and empties the observations, for a series with none. start and end
    ''' default to today's date text.
    ''' </summary>
    Public Sub InitAttributeValues(indicatorId As String)
        ' Allocation is shared with ReadIndicatorsDataInfo: whichever runs first creates the
        ' 50-slot arrays, and later calls overwrite slots in place.
        If (seriesAttributeBufferSize < 0) Then
            seriesAttributeBufferSize = 50
            ReDim seriesAttributeBufferNames(seriesAttributeBufferSize - 1)
            ReDim seriesAttributeBufferVals(seriesAttributeBufferSize - 1)
        End If

        ' The slot order is fixed as name, description, freq, start, end, so
        ' ReadSeriesAttributesFromCache returns its rows in this order.
        seriesAttributeBufferNames(0) = "name"
        seriesAttributeBufferVals(0) = indicatorId

        seriesAttributeBufferNames(1) = "description"
        seriesAttributeBufferVals(1) = ""

        seriesAttributeBufferNames(2) = "freq"
        seriesAttributeBufferVals(2) = "A"

        seriesAttributeBufferNames(3) = "start"
        seriesAttributeBufferVals(3) = Today.ToString

        seriesAttributeBufferNames(4) = "end"
        seriesAttributeBufferVals(4) = Today.ToString
        ' A count of 5 limits readers to these slots even if later slots still hold older values.
        ' An observation count of 0 makes ReadSeriesFromCache return empty arrays.
        seriesAttributeBufferCount = 5
        seriesObsBufferCount = 0
    End Sub

    ''' <summary>
    ''' Copies the filled attribute slots into a two-column array, names in column 0 and values in
    ''' column 1. It needs a count of at least 0, set by InitAttributeValues or
    ''' ReadIndicatorsDataInfo, because a count of -1 would ask for an upper bound of -2.
    ''' </summary>
    Public Sub ReadSeriesAttributesFromCache(ByRef attr As Object)
        Dim i As Integer

        ' ReDim on the ByRef Object replaces whatever the caller passed with a new two-dimensional
        ' array; with 5 attributes its bounds are (4, 1).
        ReDim attr(seriesAttributeBufferCount - 1, 1)
        For i = 0 To seriesAttributeBufferCount - 1
            attr(i, 0) = seriesAttributeBufferNames(i)
            attr(i, 1) = seriesAttributeBufferVals(i)
        Next i
    End Sub

    ''' <summary>
    ''' Returns the attributes plus two parallel arrays of dates and values. ReadIndicatorsDataArray
    ''' stores elements in reply order, sets start from the last date and end from the first. So
    ''' dates read as 2020, 2019, 2018 give start 2018 and end 2020, while ids keeps the reply
    ''' order.
    ''' </summary>
    Public Sub ReadSeriesFromCache(ByRef attr As Object, ByRef vals As Object, ByRef ids As Object)
        Dim i As Integer

        ReadSeriesAttributesFromCache(attr)

        ' An upper bound of count - 1 gives zero-length arrays when the count is 0, so a series
        ' prepared by InitAttributeValues returns empty ids and vals rather than failing.
        ids = New String(seriesObsBufferCount - 1) {}
        vals = New Double(seriesObsBufferCount - 1) {}

        For i = 0 To seriesObsBufferCount - 1
            ids(i) = seriesObsBufferIds(i)
            vals(i) = seriesObsBufferVals(i)
        Next i
    End Sub

    ''' <summary>
    ''' Enumerates every cached series as key/value pairs, in Hashtable order.
    ''' </summary>
    Public Function GetCachedSeriesEnumerator(Optional ByVal namePattern As String = Nothing) As IDictionaryEnumerator
        Return cachedSeriesInfo.GetEnumerator()
    End Function

    Public Function GetCachedSeriesCount() As Integer
        Return cachedSeriesInfo.Count()
    End Function

    ''' <summary>
    ''' Collects the series whose parent equals category into a new table and enumerates that copy.
    ''' The caller can therefore change cachedSeriesInfo while enumerating without invalidating its
    ''' enumerator.
    ''' </summary>
    Public Function GetChildSeriesEnumerator(category As Integer) As IDictionaryEnumerator
        Dim e As IDictionaryEnumerator = cachedSeriesInfo.GetEnumerator()
        Dim toAdd As Hashtable = New Hashtable()

        While (e.MoveNext())
            Dim seriesInfo As WorldBankSeriesInfo = CType(e.Value, WorldBankSeriesInfo)
            If seriesInfo.parent = category Then
                Dim idKey As String = CStr(e.Key())
                ' Keys come from cachedSeriesInfo, which holds each key at most once, so this Add
                ' never meets a duplicate.
                toAdd.Add(idKey, seriesInfo)
            End If
        End While
        Return toAdd.GetEnumerator()
    End Function

    ''' <summary>
    ''' Each selected id must contain "?". The text before it is the cached series key, and the full
    ''' id stays as the key of the result. For "BF/FI.AST.CVLT.ZS?x" the value is the series cached
    ''' under "BF/FI.AST.CVLT.ZS", or Nothing if none. Passing Nothing returns Nothing rather than
    ''' an empty enumerator.
    ''' </summary>
    Public Function GetSelectedSeriesEnumerator(ids() As String) As IDictionaryEnumerator
        If (ids Is Nothing) Then
            Return Nothing
        End If

        Dim selected As Hashtable = New Hashtable()
        ' The ids must be distinct, since Hashtable.Add throws on a repeated key.
        For Each id As String In ids
            Dim pos As Integer = id.IndexOf("?")
            Dim countryId As String = Left(id, pos)
            selected.Add(id, cachedSeriesInfo(countryId))
        Next id
        Return selected.GetEnumerator()
    End Function

    ''' <summary>
    ''' The count covers only non-aggregate countries; aggregates live in cachedCountryRegions.
    ''' </summary>
    Public Function GetCountriesEnumerator(ByRef numberOfCountries As Integer) As IDictionaryEnumerator
        numberOfCountries = cachedCountriesInfo.Count()

        Return cachedCountriesInfo.GetEnumerator()
    End Function

    Public Function GetNumberOfCountries() As Integer
        Return cachedCountriesInfo.Count
    End Function

    ''' <summary>
    ''' The name must be one cached by ReadSourcesReply. An unknown name gives Nothing from the
    ''' table, and the field access then throws.
    ''' </summary>
    Public Function GetSourceId(sourceText As String) As String
        Dim sourceInfo As WorldBankSourceInfo = CType(cachedSourcesInfo(sourceText), WorldBankSourceInfo)

        Return sourceInfo.sourceId
    End Function

    ''' <summary>
    ''' Reads an error reply shaped as an outer array holding an object whose first field's value is
    ''' an array of message objects, and takes id and value from the first message only. It returns
    ''' False as soon as the shape differs, leaving the stream partly read, and True at that
    ''' message's closing brace. Outputs are set only for fields that appear.
    ''' </summary>
    Public Function ReadErrorReply(ByRef errorCode As Integer, ByRef errorMessage As String) As Boolean

        ReadToken()
        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If

        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If

        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If

        ' The token after the opening bracket must open the wrapper object; its first field name
        ' is accepted whatever it is.
        ReadToken()
        If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
            Return False
        End If
        'find the "value" field 
        ReadToken()
        If t <> JsonTokenType.JSON_FIELDNAME Then
            Return False
        End If

        ReadToken()
        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If
        ReadToken()
        If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
            Return False
        End If

        Dim foundMessage As Boolean = False
        Do
            ReadToken()
            If (t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If

            If (t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If

            ' The id arrives as a string token and is converted with CInt, so "120" gives 120,
            ' while non-numeric text makes CInt throw.
            If val = "id" Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                errorCode = CInt(val)
            ElseIf val = "key" Then
                ReadToken()
                If (t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
            ElseIf val = "value" Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                errorMessage = CStr(val)
            Else
                ' Other fields are skipped whole, including nested objects or arrays.
                j.SkipValue()
            End If
        Loop
        ' Tokens after the first message object, including the rest of its array, are left unread.
        Return True

    End Function

    ''' <summary>
    ''' Detaches the series of one parent by setting their parent to -1. The entries stay cached, so
    ''' a later reply for the same keys re-attaches them instead of recreating them.
    ''' </summary>
    Public Sub ClearChildSeries(parentId As Integer)

        Dim e As IDictionaryEnumerator = cachedSeriesInfo.GetEnumerator()

        While (e.MoveNext())
            ' e.Current is a boxed DictionaryEntry; with Option Strict Off, o.Value is resolved
            ' late-bound.
            Dim o = e.Current
            ' Only a field of the stored object changes, not the table itself, so the enumerator
            ' stays valid.
            Dim seriesInfo As WorldBankSeriesInfo = o.Value

            If seriesInfo.parent = parentId Then
                seriesInfo.parent = -1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Same detach rule for categories whose parent is parentId. A detached category becomes its
    ''' own top in GetRootCategory's walk, because the lookup of -1 fails.
    ''' </summary>
    Public Sub ClearChildCategories(parentId As Integer)
        Dim e As IDictionaryEnumerator = cachedCategoryInfo.GetEnumerator()

        While (e.MoveNext())
            Dim o = e.Current
            Dim categoryInfo As WorldBankCategoryInfo = o.Value

            If categoryInfo.parent = parentId Then
                categoryInfo.parent = -1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Detaches every attached series and resets every category's location to -1, so afterwards
    ''' GetCategoryState returns 0 for each cached category.
    ''' </summary>
    Public Sub FlushChildSeries()
        Dim cat As WorldBankCategoryInfo
        'clear parents for series
        Dim e As IDictionaryEnumerator = cachedSeriesInfo.GetEnumerator()
        While (e.MoveNext())
            Dim o = e.Current
            Dim seriesInfo As WorldBankSeriesInfo = o.Value

            If (seriesInfo.parent >= 0) Then
                ' The parent id may have no cached category; in that case only the series is
                ' detached.
                Dim categoryInfo As WorldBankCategoryInfo = CType(cachedCategoryInfo(seriesInfo.parent), WorldBankCategoryInfo)
                If (categoryInfo IsNot Nothing) Then
                    categoryInfo.location = -1
                End If
                seriesInfo.parent = -1
            End If
        End While

        ' clear location for all categories
        e = cachedCategoryInfo.GetEnumerator()
        ' This second pass also reaches categories that have no attached series, which the first
        ' loop never touches.
        While (e.MoveNext())
            Dim o = e.Current
            cat = o.Value
            cat.location = -1
        End While
    End Sub
    ' type Reply (WDI Sources endpoint):
    ' {
    '   "id": 2,
    '   "name": "World Development Indicators",
    '   "description": " ",
    '   "vintage": "04-13-2007",
    '   "lastupdated": "2016-07-26"
    ' },
    Public Function ReadSourcesReply(parentId As Integer, Optional ByRef sourceIds As ArrayList = Nothing)
        ' Reads a reply shaped as [ header, [ source, ... ] ]. The nested loops treat the header
        ' object as one more element and pass over its fields, then read the inner array's objects
        ' one by one. The stream must reach EOF after the outer closing bracket, otherwise the
        ' result is False. The result is a boxed Boolean because no return type is declared.
        Dim sourceCount As Integer = 0

        ReadToken()
        Do
            If (t = JsonTokenType.JSON_EOF) Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            ' Each pass reads the next token at this level. An object goes to the element loop, an
            ' opening bracket starts the next inner array, and a closing bracket ends this level.
            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If
                Do
                    If t = JsonTokenType.JSON_ARRAY_END Then
                        Exit Do
                    End If

                    If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                        Exit Do
                    End If

                    If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
                        Return False
                    End If
                    ' The field values live only for one object; each object starts with fresh
                    ' locals.
                    Dim foundReference As Boolean = False
                    Dim subjectId As Integer = -1
                    Dim indicatorId As String = Nothing
                    Dim indicatorName As String = Nothing
                    Dim indicatorSource As String = Nothing
                    Dim indicatorSourceValue As String = Nothing
                    Dim indicatorUrl As String = Nothing
                    Dim indicatorUnit As String = Nothing
                    Dim indicatorOldUnit As String = Nothing
                    Dim topics As String = Nothing

                    Do
                        ReadToken()
                        If (t = JsonTokenType.JSON_OBJECT_END) Then
                            Exit Do
                        End If
                        If (t <> JsonTokenType.JSON_FIELDNAME) Then
                            Return False
                        End If
                        ' The id arrives as text and is converted with CInt, so "2" gives 2;
                        ' non-numeric text makes CInt throw.
                        If (val = "id") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then
                                Return False
                            End If
                            subjectId = CInt(val)
                        ElseIf (val = "name") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then
                                Return False
                            End If
                            indicatorName = CStr(val)

                        ElseIf (val = "url") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then
                                Return False
                            End If
                            indicatorUrl = CStr(val)
                            foundReference = True
                        Else
                            j.SkipValue()
                        End If
                        ' Reading url triggers registration, so id and name must come before url
                        ' in each object. Sources are looked up by name first, so a repeated name
                        ' keeps the first id, although sourceIds receives the entry again each
                        ' time it is seen.
                        If foundReference = True Then
                            Dim sourceInfo As WorldBankSourceInfo
                            sourceInfo = CType(cachedSourcesInfo(indicatorName), WorldBankSourceInfo)

                            If sourceInfo Is Nothing Then
                                sourceInfo = New WorldBankSourceInfo()
                                sourceInfo.sourceId = CStr(subjectId)
                                sourceInfo.sourceName = indicatorName
                                cachedSourcesInfo.Add(indicatorName, sourceInfo)
                            End If
                            If (sourceIds IsNot Nothing) Then
                                sourceIds.Add(sourceInfo)
                            End If
                            sourceCount += 1
                            foundReference = False

                        End If

                    Loop

                    ' Moves past the closing brace to the next object or to the array's closing
                    ' bracket.
                    ReadToken()
                Loop

            Loop
            ' After the inner levels close, this reads what follows the outer closing bracket,
            ' normally EOF.
            ReadToken()
        Loop
        If t <> JsonTokenType.JSON_EOF Then
            Return False
        End If

        Return True
    End Function
    'start of /series response
    ' [ 	{ "page": "1", "pages": "1", "per_page": "x", "total": xxx, "lastupdated": "date" }, 
    ' or 	{ "page": 78, "pages": 79, "per_page": 50, "total": 3923 } 
    ' or 	{ "message": [ {
    Public Function ReadHeaderInfo(ByRef worldBankPageInfo As WorldBankPageInfo)
        ' Consumes the opening bracket and the header object, leaving t on the token after the
        ' header, normally the data array's opening bracket. Returns False for an empty stream, an
        ' empty or unopened array, or a header ReadPageInfo rejects. A { "message": [ { ...
        ' element is rejected because, after its array opens, the next token is an object where a
        ' field name is expected.
        ReadToken()

        If t = JsonTokenType.JSON_EOF Then
            Return False
        End If

        If t = JsonTokenType.JSON_ARRAY_END Then
            Return False
        End If

        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If
        ' Loops until the data array begins. The first pass reads the header's opening brace; the
        ' second pass, after ReadPageInfo has stopped on the closing brace, reads the next token.
        Do
            If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                Exit Do
            End If

            ReadToken()
            If t = JsonTokenType.JSON_NULL Then
                Exit Do
            End If
            If t = JsonTokenType.JSON_ARRAY_END Then
                'empty array
                Exit Do
            End If
            If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                Exit Do
            End If
            ' The page info is replaced rather than filled, so any object the caller passed is
            ' dropped. A null after the header still returns True with the header stored.
            worldBankPageInfo = New WorldBankPageInfo()
            If Not ReadPageInfo(worldBankPageInfo) Then
                Return False
            End If
        Loop
        Return True
    End Function
    ''' <summary>
    ''' Reads header fields after the opening brace until a closing brace, either bracket, or null.
    ''' page and pages must be number tokens, so a header with "page": "1" as text returns False.
    ''' per_page accepts any non-null value, number or text, through CInt. Unknown fields have their
    ''' value consumed with a single ReadToken, so they must be scalars.
    ''' </summary>
    Public Function ReadPageInfo(pageInfo As WorldBankPageInfo)
        Do
            ReadToken()

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_OBJECT_END Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_NULL Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_FIELDNAME Then
                Return False
            End If

            If (val = "page") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                ' pageNumber holds a Double; callers convert it with CInt or use it directly in
                ' integer id arithmetic.
                pageInfo.pageNumber = CDbl(val)
            ElseIf (val = "pages") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                pageInfo.pages = CInt(val)

            ElseIf (val = "per_page") Then
                ReadToken()
                ' A null per_page leaves perPage at whatever it held before.
                If (val IsNot Nothing) Then
                    pageInfo.perPage = CInt(val)
                End If
            ElseIf (val = "total") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                pageInfo.total = CInt(val)
            ElseIf val = "lastupdated" Then
                ' The value is consumed whether it is a date string or null.
                ReadToken()
                'date can be null
            Else
                ReadToken()
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Reads one country object after its opening brace has been consumed, up to the matching
    ''' closing brace, and copies id, iso2 code, name, region id and region value into countryInfo.
    ''' Each field must be one of the handled names. There is no branch that skips other values, so
    ''' an unlisted field's value would be met where a field name is expected, and the method would
    ''' return False.
    ''' </summary>
    Public Function ReadCountryInfo(parentId As Integer, ByRef countryInfo As WorldBankCountryInfo)
        Dim countryName As String = Nothing
        Dim countryid As String = Nothing

        Dim countryIso2Code As String = Nothing
        Dim countryRegionId As String = Nothing
        Dim countryRegionValue As String = Nothing
        Dim countryAdminRegionId As String = Nothing
        Dim countryAdminRegionValue As String = Nothing
        Dim countryincomeLevelId As String = Nothing
        Dim countryincomeLevelValue As String = Nothing
        Dim countrylendingTypeId As String = Nothing
        Dim countrylendingTypeValue As String = Nothing


        Do
            ReadToken()

            If (t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_FIELDNAME Then
                Return False
            End If

            If (val = "id") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                countryid = CStr(val)
            ElseIf (val = "iso2Code") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                countryIso2Code = CStr(val)
            ElseIf (val = "name") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                countryName = CStr(val)


            ElseIf (val = "region") Then
                ' The region must be a nested object whose id and value are strings; any other
                ' field in it has its value consumed by one token.
                ReadToken()
                If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
                    Return False
                End If
                Do
                    ReadToken()

                    If (t = JsonTokenType.JSON_OBJECT_END) Then
                        Exit Do
                    End If
                    If (t <> JsonTokenType.JSON_FIELDNAME) Then
                        Return False
                    End If
                    If (val = "id") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        countryRegionId = CStr(val)
                    ElseIf (val = "value") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        countryRegionValue = CStr(val)
                    Else
                        ReadToken()

                    End If
                Loop

            ElseIf (val = "adminregion") Then
                ' These nested objects are skipped whole, so their contents never reach
                ' countryInfo.
                j.SkipValue()
            ElseIf (val = "incomeLevel") Then
                j.SkipValue()
            ElseIf (val = "lendingType") Then
                j.SkipValue()
            ElseIf (val = "capitalCity") Then
                ' Capital city, longitude and latitude must be strings, possibly empty, and their
                ' values are discarded; a null here makes the method return False.
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
            ElseIf (val = "longitude") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
            ElseIf (val = "latitude") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If

            End If


        Loop
        ' Fields absent from the object stay Nothing here, and ReadCountriesArray's iso2 Length
        ' test cannot accept a Nothing code.
        countryInfo.countryId = countryid
        countryInfo.countryIso2Code = countryIso2Code
        countryInfo.countryName = countryName
        countryInfo.countryRegionId = countryRegionId
        countryInfo.countryRegionValue = countryRegionValue

        Return True
    End Function
    ''' <summary>
    ''' Reads [ header, [ country, ... ] ]. The header's page data always goes onto category
    ''' 200000000 whatever parentId is, and the country array goes to ReadCountriesArray. After
    ''' parsing, when parentId is 800000000, each cached aggregate region gets a category under it.
    ''' </summary>
    Public Function ReadCountriesReply(parentId As Integer, pageNumber As Integer)
        ReadToken()
        Dim saveCatId, catId As Integer
        Do
            If (t = JsonTokenType.JSON_EOF) Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If
            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If


                Dim worldBankPageInfo As New WorldBankPageInfo
                If Not ReadPageInfo(worldBankPageInfo) Then
                    Return False
                End If
                SetCategoryPageInformation(200000000, worldBankPageInfo)
                ' This is the token after the header's closing brace; a closing bracket means the
                ' reply carried no country array.
                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    ' only the header information was returned, no data
                    Exit Do
                End If
                ' On return t is the country array's closing bracket, so the next pass reads the
                ' outer closing bracket and leaves both loops.
                ReadCountriesArray(parentId, worldBankPageInfo)

            Loop

        Loop
        saveCatId = 0
        catId = 0
        ' Regions are numbered from 800000001 in Hashtable enumeration order, so the second region
        ' enumerated becomes 800000002; the numbering follows that order, not the reply order.
        If parentId = 800000000 Then
            Dim f As IDictionaryEnumerator = cachedCountryRegions.GetEnumerator
            While (f.MoveNext())
                Dim o = f.Current
                Dim countryInfo As WorldBankCountryInfo = o.Value
                saveCatId += 1
                catId = 800000000 + saveCatId

                Dim categoryInfo As WorldBankCategoryInfo
                categoryInfo = CType(cachedCategoryInfo(catId), WorldBankCategoryInfo)
                If (categoryInfo Is Nothing) Then
                    categoryInfo = New WorldBankCategoryInfo(1, 1, "")
                    categoryInfo.description = countryInfo.countryName
                    categoryInfo.link = countryInfo.countryIso2Code

                    ' Always true here because parentId is 800000000; the same guard appears in
                    ' every category builder.
                    If (parentId >= 0) Then
                        categoryInfo.parent = parentId
                    End If
                    cachedCategoryInfo.Add(catId, categoryInfo)
                Else
                    ' Re-parenting rule used throughout the class: when an existing category moves
                    ' to a new parent, the old parent's location is set to -1 before the link
                    ' changes. A category whose parent is unchanged is left alone.
                    If parentId >= 0 Then
                        If (categoryInfo.parent <> parentId) Then
                            SetCategoryState(categoryInfo.parent, -1)
                            categoryInfo.parent = parentId
                        End If
                    End If
                End If
            End While
        End If
        Return True
    End Function
    ''' <summary>
    ''' Expects t on the array's opening bracket. Each element's opening brace is consumed by the
    ''' ReadToken at the top of the loop, and the rest of the element by ReadCountryInfo. Returns
    ''' with t on the closing bracket, or False at the first element ReadCountryInfo rejects.
    ''' </summary>
    Public Function ReadCountriesArray(parentId As Integer, worldBankPageInfo As WorldBankPageInfo) As Boolean
        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If
        Dim categoryNo As Integer = 0
        Do
            ReadToken()

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            Dim foundReference As Boolean = False

            Dim countryInfo As New WorldBankCountryInfo
            If Not ReadCountryInfo(parentId, countryInfo) Then
                Return False
            End If

            Dim countriesInfo As WorldBankCountryInfo
            Dim countryRegionsInfo As WorldBankCountryInfo
            ' Both tables are keyed by name, so a country already cached under its name is neither
            ' re-added nor reclassified.
            countriesInfo = CType(cachedCountriesInfo(countryInfo.countryName), WorldBankCountryInfo)

            countryRegionsInfo = CType(cachedCountryRegions(countryInfo.countryName), WorldBankCountryInfo)
            If countriesInfo Is Nothing Then
                ' An entry counts as an aggregate only when it has a non-empty iso2 code, region
                ' id "NA" and region value "Aggregates". The non-short-circuit And evaluates every
                ' test, so iso2Code must not be Nothing. Anything else, including an "NA" region
                ' with another value, goes to the country table.
                If (countryInfo.countryIso2Code.Length > 0) And
                    (countryInfo.countryRegionId = "NA") And
                    (countryInfo.countryRegionValue = "Aggregates") Then
                    ' if total of all countries
                    ' or dev countries, middle east, africa ect (region value= aggregate)
                    If (countryRegionsInfo Is Nothing) Then
                        ' put in outgoing array
                        cachedCountryRegions.Add(countryInfo.countryName, countryInfo)
                    End If
                Else
                    ' Hashtable.Add throws on a Nothing key, so each country object needs a name.
                    cachedCountriesInfo.Add(countryInfo.countryName, countryInfo)
                End If
            End If
            'make category file  just countries because ther are only 200
            If parentId = 200000000 Then

                Dim catId As Integer
                ' Category numbering skips only entries whose region id is "NA", compared
                ' case-insensitively. The counter restarts at 0 on each call, so the third such
                ' country on any page gets id 200000003, and later pages reuse the ids of earlier
                ' ones.
                If StrComp(countryInfo.countryRegionId, "NA", CompareMethod.Text) <> 0 Then
                    categoryNo += 1
                    catId = parentId + categoryNo

                    Dim categoryInfo As WorldBankCategoryInfo
                    categoryInfo = CType(cachedCategoryInfo(catId), WorldBankCategoryInfo)
                    If (categoryInfo Is Nothing) Then
                        'parent page must be 200000000
                        categoryInfo = New WorldBankCategoryInfo(1, 1, "")

                        If (parentId >= 0) Then
                            categoryInfo.parent = parentId
                        End If
                        categoryInfo.description = countryInfo.countryName
                        categoryInfo.link = countryInfo.countryIso2Code

                        cachedCategoryInfo.Add(catId, categoryInfo)
                    Else
                        If parentId >= 0 Then
                            If (categoryInfo.parent <> parentId) Then
                                SetCategoryState(categoryInfo.parent, -1)
                                categoryInfo.parent = parentId
                            End If
                        End If
                    End If

                End If

            End If

        Loop

        Return True
    End Function
    ''' <summary>
    ''' Reads a single-series data reply [ header, [ observation, ... ] ] into the observation
    ''' buffer through ReadIndicatorsDataArray. A null or empty data array ends parsing with True
    ''' and leaves the buffers as they were.
    ''' </summary>
    Public Function ReadIndicatorsDataReply()
        ReadToken()

        Do
            If t = JsonTokenType.JSON_EOF Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            ' A null at the top level also ends parsing, which covers a reply that is just null.
            If t = JsonTokenType.JSON_NULL Then
                ' earlier on wdi  json  workds bank did not ave a correct datset
                Exit Do
            End If

            ' returns with array open
            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If
            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If

                Dim worldBankPageInfo As New WorldBankPageInfo

                If Not ReadPageInfo(worldBankPageInfo) Then
                    Return False
                End If


                ' This is the token after the header; null or a closing bracket means there are no
                ' observations.
                ReadToken()

                If (t = JsonTokenType.JSON_NULL) Then
                    Exit Do
                End If

                If t = JsonTokenType.JSON_ARRAY_END Then
                    ' there was no data
                    Exit Do
                End If

                worldBankPageInfo.pages = 1

                ReadIndicatorsDataArray()
            Loop
        Loop

        Return True
    End Function
    ' note: some data values are in Strings, e.g. value = "31,836.03836" other values will have comma seperated strings for ':'
    Public Function ReadIndicatorsDataArray() As Boolean

        ' Stores each kept observation's date and value in the observation buffer, then appends
        ' start and end to the attribute buffer. Elements without a country id are dropped, and so
        ' are dates marked MRV, Most Recent Value or Target. Expects t on the opening bracket;
        ' otherwise it returns False without touching either buffer.
        If t = JsonTokenType.JSON_NULL Then
            Return False
        End If

        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If


        Dim seriesNo As Integer = 0

        Do
            ReadToken()

            ' Allocation happens inside the loop so that the first element triggers it, and the
            ' capacity check before storing guarantees that index seriesNo fits.
            If seriesObsBufferSize < 0 Then
                seriesObsBufferSize = 1000
                ReDim seriesObsBufferIds(seriesObsBufferSize - 1)
                ReDim seriesObsBufferVals(seriesObsBufferSize - 1)
            End If

            If (t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            Dim indicatorsDataInfo As New WorldBankIndicatorsDataInfo
            Dim foundReference As Boolean = False
            ' The count stays -1 while reading, so a False return part-way through leaves -1
            ' rather than a partial count.
            seriesObsBufferCount = -1

            ' When the arrays are full, the capacity doubles and ReDim Preserve keeps the stored
            ' data. The upper bound equals the new size, so after 1000 entries the arrays hold
            ' 2001 slots.
            If seriesNo >= seriesObsBufferSize Then
                seriesObsBufferSize *= 2
                ReDim Preserve seriesObsBufferIds(seriesObsBufferSize)
                ReDim Preserve seriesObsBufferVals(seriesObsBufferSize)
            End If

            If Not Me.ReadIndicatorsDataInfo(indicatorsDataInfo) Then
                Return False
            End If

            Dim i, p, k As Integer
            ' Elements whose country id could not be recovered are dropped without being stored.
            If indicatorsDataInfo.countryId.Length = 0 Then
                Continue Do
            End If


            Dim sMRV = "MRV"
            Dim sMostRecentValue = "Most Recent Value"
            Dim sTarget = "Target"
            ' InStr returns a 1-based position or 0, and the bitwise Or of two positions is
            ' non-zero exactly when either text occurs. "2019" gives 0 and is kept, while a date
            ' containing "MRV" gives at least 1 and is skipped. If k treats any non-zero Integer
            ' as True.
            i = InStr(indicatorsDataInfo.ind_date, sMRV) Or InStr(indicatorsDataInfo.ind_date, sMostRecentValue)
            p = InStr(indicatorsDataInfo.ind_date, sTarget)
            k = i Or p
            If k Then
                Continue Do
            End If


            seriesObsBufferIds(seriesNo) = indicatorsDataInfo.ind_date

            ' Any failure while storing the value leaves NaN for that date, so the date is still
            ' counted.
            Try
                seriesObsBufferVals(seriesNo) = indicatorsDataInfo.ind_value
            Catch
                seriesObsBufferVals(seriesNo) = Double.NaN
            End Try

            seriesNo += 1
        Loop
        ' Elements are stored in reply order, so index 0 holds the first date read and seriesNo -
        ' 1 the last.
        seriesObsBufferCount = seriesNo

        ' Start and end are appended after the attributes of the last element read, because
        ' ReadIndicatorsDataInfo rebuilds the buffer for each element. Start takes the last stored
        ' date and end the first. At least one observation must have been kept, because seriesNo -
        ' 1 is used as an index.
        seriesAttributeBufferNames(seriesAttributeBufferCount) = "start"
        seriesAttributeBufferVals(seriesAttributeBufferCount) = seriesObsBufferIds(seriesNo - 1)

        seriesAttributeBufferCount += 1
        seriesAttributeBufferNames(seriesAttributeBufferCount) = "end"
        seriesAttributeBufferVals(seriesAttributeBufferCount) = seriesObsBufferIds(0)
        seriesAttributeBufferCount += 1


        Return True
    End Function

    ''' <summary>
    ''' Reads [ header, [ observation, ... ] ] for one category. The header fills the caller's page
    ''' info and is stored on category parentId with its page count forced to 1, and the array goes
    ''' to the per-category ReadIndicatorsDataArray. parentId must already be cached, because its
    ''' origPageNumber is set without a Nothing check.
    ''' </summary>
    Public Function ReadIndicatorsDataReply(parentId As Integer, worldBankPageInfo As WorldBankPageInfo, ByRef countriesList As ArrayList)
        ReadToken()

        Do
            If t = JsonTokenType.JSON_EOF Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            ' returns with array open
            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If
            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If


                ' Unlike most readers, this fills the caller's WorldBankPageInfo rather than a new
                ' one, so the caller sees the header afterwards.
                If Not ReadPageInfo(worldBankPageInfo) Then
                    Return False
                End If


                ReadToken()

                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If

                ' Forcing pages to 1 makes SetCategoryPageInformation record a single page
                ' whatever the header said; a header with pages 79 still stores 1.
                worldBankPageInfo.pages = 1

                Dim catInfo As WorldBankCategoryInfo = cachedCategoryInfo(parentId)
                ' Records the header's page number on the category itself. GetCategoryInfo lists a
                ' category under its own parent only when this field equals the requested page.
                catInfo.origPageNumber = CInt(worldBankPageInfo.pageNumber)
                SetCategoryPageInformation(parentId, worldBankPageInfo)
                ReadIndicatorsDataArray(parentId, worldBankPageInfo, countriesList)
            Loop

        Loop

        Return True
    End Function
    ' note: some data values are in Strings, e.g. value = "31,836.03836" other values will have comma seperated strings for ':'
    Public Function ReadIndicatorsDataArray(parentId As Integer, worldBankPageInfo As WorldBankPageInfo, ByRef countriesList As ArrayList) As Boolean

        ' Expects t on the array's opening bracket and returns with t on its closing bracket. Each
        ' kept element creates or updates the series keyed by its "country/indicator" text.
        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If

        Dim seriesNo As Integer = 0

        Do
            ReadToken()

            If (t = JsonTokenType.JSON_ARRAY_END) Then
                Exit Do
            End If
            Dim indicatorsDataInfo As New WorldBankIndicatorsDataInfo
            Dim foundReference As Boolean = False
            If Not Me.ReadIndicatorsDataInfo(indicatorsDataInfo) Then
                Return False
            End If

            If indicatorsDataInfo.countryId.Length = 0 Then
                Continue Do
            End If

            ' countriesList must not be Nothing. It gets one entry per kept element, so a country
            ' appears once for each of its dates.
            countriesList.Add(indicatorsDataInfo.countryId)
            seriesNo += 1

            Dim seriesInfo As New WorldBankSeriesInfo
            ' ReadIndicatorsDataInfo built the key as countryId + "/" + indicatorId, so the
            ' observations for several dates of one country share one series.
            Dim seriesObj = cachedSeriesInfo(indicatorsDataInfo.indicatorId)
            If seriesObj Is Nothing Then
                seriesInfo.indicatorId = indicatorsDataInfo.indicatorId

                seriesInfo.indicatorDescr = indicatorsDataInfo.indicatorDescr
                ' The name is the full "country/indicator" key here, not a display name.
                seriesInfo.indicatorName = indicatorsDataInfo.indicatorId

                seriesInfo.indicatorFreq = indicatorsDataInfo.indicatorFreq
                seriesInfo.countryId = indicatorsDataInfo.countryId
                seriesInfo.countryName = indicatorsDataInfo.countryName

                seriesInfo.parent = parentId
                ' location is the reader position at the start of the element, the value
                ' GetCategoryInfo sorts series by.
                seriesInfo.location = indicatorsDataInfo.location
                If Not cachedSeriesInfo.Contains(indicatorsDataInfo.indicatorId) Then
                    cachedSeriesInfo.Add(indicatorsDataInfo.indicatorId, seriesInfo)
                End If
            Else
                If parentId >= 0 Then
                    If (seriesObj.parent <> parentId) Then
                        SetCategoryState(seriesObj.parent, -1)
                        seriesObj.parent = parentId
                    End If
                End If
                ' Later elements with the same key only move location, so it ends at the position
                ' of the last element read for that key, for example the 2019 element when 2020
                ' came first.
                seriesObj.location = indicatorsDataInfo.location
            End If

        Loop

        Return True
    End Function
    ''' <summary>
    ''' Reads one observation object after its opening brace, up to the closing brace. It fills
    ''' indicatorsDataInfo when one is given and rebuilds the attribute buffer as a freq slot for
    ''' each date field, followed by name and description. Returns True as a boxed Object, or False
    ''' at the first token of an unexpected type.
    ''' </summary>
    Public Function ReadIndicatorsDataInfo(Optional ByRef indicatorsDataInfo As WorldBankIndicatorsDataInfo = Nothing) As Object
        ' The position is captured before any field is read, so it marks the element's start for
        ' sorting.
        Dim location As Long = j.GetPosition()

        Dim indicatorId As String = Nothing

        Dim indicatorDescr As String = Nothing

        Dim countryId As String = Nothing
        Dim countryName As String = Nothing
        Dim countryiso3code As String = Nothing

        Dim frequency As String = Nothing
        Dim value As Double = 0
        Dim obsDate As String = Nothing
        Dim unit As String = Nothing
        Dim unitValue As String = Nothing
        Dim oldUnit As String = Nothing
        Dim obs_status As String = Nothing
        Dim decimalnumbers As Integer = 0


        Dim seriesNo As Integer = 0


        seriesAttributeBufferCount = -1
        If seriesAttributeBufferSize < 0 Then
            seriesAttributeBufferSize = 50
            ReDim seriesAttributeBufferNames(seriesAttributeBufferSize - 1)
            ReDim seriesAttributeBufferVals(seriesAttributeBufferSize - 1)
        End If

        Do
            ReadToken()
            ' Capacity is checked before every token, so the indices stay in range however many
            ' date fields arrive; the doubled ReDim Preserve bound gives size + 1 slots.
            If seriesNo >= seriesAttributeBufferSize Then
                seriesAttributeBufferSize = seriesAttributeBufferSize * 2
                ReDim Preserve seriesAttributeBufferNames(seriesAttributeBufferSize)
                ReDim Preserve seriesAttributeBufferVals(seriesAttributeBufferSize)
            End If

            If (t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If

            ' Expected JSON_FIELDNAME
            If (t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If

            If (val = "indicator") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
                    Return False
                End If
                ' Read indicator ID and description
                Do
                    ' The inner loop ends at the first token that is not a field name, normally
                    ' the closing brace; id and value must be strings.
                    ReadToken()
                    If t <> JsonTokenType.JSON_FIELDNAME Then
                        Exit Do
                    End If

                    If (val = "id") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        indicatorId = CStr(val)
                    ElseIf (val = "value") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        indicatorDescr = CStr(val)
                    End If
                Loop
            ElseIf (val = "country") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then
                    Return False
                End If
                ' Read country id and name
                Do
                    ReadToken()
                    If t <> JsonTokenType.JSON_FIELDNAME Then
                        Exit Do
                    End If

                    If (val = "id") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        countryId = CStr(val)
                    ElseIf (val = "value") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then
                            Return False
                        End If
                        countryName = CStr(val)
                    End If
                Loop

            ElseIf (val = "countryiso3code") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                countryiso3code = CStr(val)

            ElseIf (val = "date") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                obsDate = CStr(val)
                seriesAttributeBufferNames(seriesNo) = "freq"

                ' The frequency comes from the date text: "2019Q3" has "Q" at index 4 and gives Q,
                ' "2019M07" gives M, and "2019" gives A. A letter at index 0 does not count,
                ' because the test is > 0.
                If obsDate.IndexOf("Q") > 0 Then
                    frequency = "Q"
                ElseIf obsDate.IndexOf("M") > 0 Then
                    frequency = "M"
                Else
                    frequency = "A"
                End If

                seriesAttributeBufferVals(seriesNo) = frequency
                seriesNo += 1

            ElseIf (val = "value") Then
                ReadToken()
                ' Numbers and numeric text both go through CDbl, so 31.5 and "31.5" give the same
                ' value; text CDbl cannot parse makes it throw.
                If (t = JsonTokenType.JSON_NUMBER) Then
                    value = CDbl(val)

                ElseIf (t = JsonTokenType.JSON_STRING) Then
                    value = CDbl(val)
                Else

                    ' A null or any other non-numeric token is a missing year, stored as NaN.
                    value = Double.NaN


                End If


            ElseIf (val = "unit") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                unit = CStr(val)

            ElseIf (val = "obs_status") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                obs_status = CStr(val)

            ElseIf (val = "decimal") Then
                ReadToken()

                ' Decimal places accept a number or numeric text; null or any other token gives 0.
                If (t = JsonTokenType.JSON_NUMBER) Then
                    decimalnumbers = CInt(val)
                ElseIf (t = JsonTokenType.JSON_STRING) Then
                    decimalnumbers = CInt(val)
                Else
                    decimalnumbers = 0

                End If

            Else
                ' Unknown fields have their value consumed with one token, so they must be
                ' scalars.
                ReadToken()
            End If
        Loop
        ' country and country iso3 code sometimes is empty
        ' country is not empty but countryid is empty
        If countryId.Length = 0 Then
            Dim countryInfo As WorldBankCountryInfo
            Dim countryRegionInfo As WorldBankCountryInfo
            ' A name found in either table, a country or an aggregate region, sets countryId to
            ' that entry's own id. If the name is in neither table, countryId stays empty and
            ' callers skip the element. The country object must carry an id field, since a Nothing
            ' countryId fails at Length above.
            countryInfo = CType(cachedCountriesInfo(countryName), WorldBankCountryInfo)
            countryRegionInfo = CType(cachedCountryRegions(countryName), WorldBankCountryInfo)

            If countryInfo IsNot Nothing Then
                countryId = countryInfo.countryId

            ElseIf countryRegionInfo IsNot Nothing Then
                countryId = countryRegionInfo.countryId
            End If
        End If

        seriesAttributeBufferNames(seriesNo) = "name"
        ' Any non-empty text compares greater than "", so the name is "BF/FI.AST.CVLT.ZS" when a
        ' country id exists and just the indicator id otherwise. IIf evaluates both branches
        ' before choosing.
        seriesAttributeBufferVals(seriesNo) = IIf(countryId > "", countryId + "/" + indicatorId, indicatorId)
        seriesNo += 1

        seriesAttributeBufferNames(seriesNo) = "description"
        seriesAttributeBufferVals(seriesNo) = indicatorDescr
        seriesNo += 1


        If (indicatorsDataInfo IsNot Nothing) Then
            indicatorsDataInfo.location = location

            ' Unlike the name slot, this key always has the slash, so an empty country id gives
            ' "/" plus the indicator id; callers skip such elements by testing countryId.
            indicatorsDataInfo.indicatorId = countryId + "/" + indicatorId

            indicatorsDataInfo.indicatorDescr = indicatorDescr
            indicatorsDataInfo.indicatorFreq = frequency
            indicatorsDataInfo.countryId = countryId

            indicatorsDataInfo.countryName = countryName
            indicatorsDataInfo.countryiso3code = countryiso3code

            indicatorsDataInfo.ind_value = value

            indicatorsDataInfo.ind_date = obsDate
            indicatorsDataInfo.unit = unit
            indicatorsDataInfo.obs_status = obs_status
            indicatorsDataInfo.decimalnumbers = decimalnumbers

        End If
        ' used to return values on a level for user selected series
        seriesAttributeBufferCount = seriesNo


        Return True
    End Function
    ' type Reply (WDI/ WWDI):
    ' { "page": 1, 'pages": 1, "per_page": "50", "total": 48,"sourceid": "30", "lastupdated": "2015-05-26"},
    Public Function ReadIndicatorsBySourceReply(parentId As Integer, sourceId As Integer, searchExpression As String) As Boolean

        ' Reads [ header, [ indicator, ... ] ] and keeps, as categories under parentId, only the
        ' indicators whose lowercased "name(id)" text matches the lowercased search expression.
        ' Lowercasing both sides makes the match case-insensitive.
        searchExpression = LCase(searchExpression)
        ReadToken()

        Do
            If t = JsonTokenType.JSON_EOF Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If

            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If

                Dim worldBankPageInfo As New WorldBankPageInfo

                If Not ReadPageInfo(worldBankPageInfo) Then
                    Return False
                End If
                ' ReadPageInfo normally stops on the header's closing brace; a closing bracket
                ' here means the reply ended inside the header.
                If (t = JsonTokenType.JSON_ARRAY_END) Then
                    Exit Do
                End If

                'point at beginning of array of indicators
                ReadToken()


                ' The indicator array must follow the header directly, or the method returns
                ' False.
                If t <> JsonTokenType.JSON_ARRAY_BEGIN Then

                    Return False
                End If

                Dim indicatorNo As Integer = 0

                Do
                    ReadToken()

                    Dim startPos As Long = j.GetPosition()
                    If t = JsonTokenType.JSON_ARRAY_END Then
                        Exit Do
                    End If

                    Dim indicatorInfo As New WorldBankIndicatorsInfo

                    ' ReadIndicatorsInfo receives parentId as its source id, and with no topics
                    ' table given it collects no topics.
                    If Not ReadIndicatorsInfo(parentId, parentId, indicatorInfo) Then
                        Return False
                    End If
                    ' The counter counts every indicator on the page, matched or not, so a match's
                    ' id reflects its position in the reply.
                    indicatorNo += 1
                    ' see if any indicator matches the searchExpression
                    Dim category As String = LCase(indicatorInfo.indicatorName & "(" & indicatorInfo.indicatorId & ")")
                    ' With a "*" the search text is a Like pattern, in which "?", "#" and brackets
                    ' also act as wildcards; otherwise it is a plain substring search. "gdp"
                    ' matches "gdp per capita(ny.gdp.pcap.cd)", and so does "gdp*".
                    Dim l As Long = InStr(searchExpression, "*")
                    Dim found As Boolean = False

                    If l > 0 Then
                        found = (category Like searchExpression)
                    Else
                        Dim m As Long = InStr(category, searchExpression)
                        If m > 0 Then found = True
                    End If
                    If found Then

                        ' The topic and page terms are multiplied by 0, so the id is 400000000 +
                        ' sourceId * 1000000 + indicatorNo; source 2 with a match at position 7
                        ' gives 402000007.
                        Dim categoryId As Integer = (400000000 + sourceId * 1000000 + 0 * 10000 + 0 * 100 + indicatorNo)

                        Dim categoryInfo As WorldBankCategoryInfo
                        categoryInfo = cachedCategoryInfo(categoryId)
                        If categoryInfo Is Nothing Then
                            categoryInfo = New WorldBankCategoryInfo(1, 1, "")
                            categoryInfo.link = indicatorInfo.indicatorId
                            categoryInfo.description = indicatorInfo.indicatorName & "(" & indicatorInfo.indicatorId & ")"
                            categoryInfo.parent = parentId
                            cachedCategoryInfo.Add(categoryId, categoryInfo)

                        Else
                            If parentId >= 0 Then
                                If categoryInfo.parent <> parentId Then
                                    SetCategoryState(categoryInfo.parent, -1)
                                    categoryInfo.parent = parentId
                                End If
                            End If
                        End If

                    End If

                Loop


            Loop

        Loop

        Return True
    End Function

    '----------------------------------------------------------------
    ' Start of   "reply" module
    '----------------------------------------------------------------


    ' type Reply (endpoint sources/2/indicators/,  http://api.worldbank.org/v2/en/source/2/indicator?per_page=50&Format=json
    '     	{"id": "GC.BAL.CASH.GD.ZS", "sourceNote": "Cash balance comprises cash and marketable securities held by the ... national government. ...
    '     	 ... Data represent end-of-year balances (in percent of GDP). ...",
    '     	"source": { "id": "54", "value": "Green Book 2015" },
    '      	 "name": "Cash surplus/deficit (% of GDP)",
    '     	 "sourceOrganization": "International Monetary Fund, Government Finance Statistics Yearbook, International Financial Statistics and data files, and World Bank and OECD GDP estimates." }, ...
    ' "topics":  [{"value":"Public Sector "}] }, "

    '----------------------------------------------------------------
    ' Start of   "data" module
    '----------------------------------------------------------------

    'response in base 2   or 200000000
    '{ "indicator": { "id": "FI.AST.CVLT.ZS", "value": "Asset value traded on stock exchanges (% of GDP)" },
    '       	"country": { "id": "BF", "value": "Burkina Faso" }, "countryiso3code": "", "date": "1992", "value": null, 
    '       	"unit": "", "obs_status": "", "decimal": "0" },


    Public Function ReadIndicatorsReply(parentId As Integer, srcId As Integer, vsURL As String, Optional topicId As Integer = Nothing, Optional ByRef worldBankPageInfo As WorldBankPageInfo = Nothing,
                                        Optional showAllCountries As Boolean = True, Optional countryId As String = Nothing,
    Optional showTopicsBySource As Boolean = False, Optional showIndicatorsOnly As Boolean = False) As Boolean

        ' Reads [ header, [ indicator, ... ] ] and then builds categories from what was collected:
        ' one per distinct topic with showTopicsBySource, one per distinct indicator with
        ' showIndicatorsOnly, and otherwise ReadIndicatorsArray builds them itself. topics and
        ' uniqueIndicators collect across the whole reply, so an item repeated across elements
        ' yields one category.
        ReadToken()
        Dim topics As New Hashtable()
        Dim uniqueIndicators As New Hashtable()

        Do
            If t = JsonTokenType.JSON_EOF Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If

            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If
                ' The caller's page info is replaced by the header just read, and the last header
                ' read supplies the page number and count that later category entries take.
                worldBankPageInfo = New WorldBankPageInfo
                If Not ReadPageInfo(worldBankPageInfo) Then
                    Return False
                End If
                ' Has no effect when parentId has no cached category, so the header is stored only
                ' for known parents.
                SetCategoryPageInformation(parentId, worldBankPageInfo)

                If (t = JsonTokenType.JSON_ARRAY_END) Then

                    Exit Do
                End If

                ' Moves onto the indicator array's opening bracket, which ReadIndicatorsArray
                ' requires.
                ReadToken()

                ReadIndicatorsArray(parentId, srcId, vsURL, worldBankPageInfo, topicId, uniqueIndicators, showAllCountries, countryId, showTopicsBySource, showIndicatorsOnly, topics)
            Loop
        Loop
        ' When topics were requested but none were found, the indicators-only branch is tested
        ' next.
        If showTopicsBySource And topics.Count > 0 Then

            Dim topicNo As Integer = 0
            Dim topicCategoryId As Integer = 0

            Dim e As IDictionaryEnumerator = topics.GetEnumerator()
            Dim topicinfo As New WorldBankTopicInfo
            Do While e.MoveNext()
                topicinfo = CType(e.Value, WorldBankTopicInfo)
                topicNo = topicNo + 1

                ' Topic ids follow Hashtable enumeration order: source 2's first enumerated topic
                ' gets 200000000 + 200 + 1, then 400000000 more, giving 600000201.
                topicCategoryId = 200000000 + srcId * 100 + topicNo
                topicCategoryId = topicCategoryId + 400000000

                Dim categoryInfo As WorldBankCategoryInfo

                categoryInfo = cachedCategoryInfo(topicCategoryId)
                If (categoryInfo Is Nothing) Then
                    ' worldBankPageInfo holds the header of the last page read.
                    categoryInfo = New WorldBankCategoryInfo(worldBankPageInfo.pageNumber, worldBankPageInfo.pages, vsURL)
                    categoryInfo.description = topicinfo.topicName
                    categoryInfo.parent = parentId
                    categoryInfo.link = topicinfo.topicId
                    categoryInfo.location = srcId 'fake a location since some category location is "-1" for expanded
                    cachedCategoryInfo.Add(topicCategoryId, categoryInfo)

                Else
                    If parentId >= 0 Then
                        If categoryInfo.parent <> parentId Then
                            SetCategoryState(categoryInfo.parent, -1)
                            categoryInfo.parent = parentId
                        End If
                    End If
                End If


            Loop

        ElseIf showIndicatorsOnly Then

            Dim indicatorNo As Integer = 0
            Dim e As IDictionaryEnumerator = uniqueIndicators.GetEnumerator()

            While (e.MoveNext())
                Dim o = e.Current
                Dim indicatorInfo As WorldBankIndicatorsInfo = o.Value
                indicatorNo += 1
                ' The id combines source, page and position in enumeration order; source 2 on page
                ' 3 with the fifth entry gives 400000000 + 2000000 + 300 + 5 = 402000305.
                ' pageNumber is a Double, so the sum is converted to Integer on assignment.
                Dim categoryId As Integer =
                400000000 + srcId * 1000000 + 0 * 10000 + worldBankPageInfo.pageNumber * 100 + indicatorNo

                Dim categoryInfo As WorldBankCategoryInfo
                categoryInfo = cachedCategoryInfo(categoryId)

                If categoryInfo Is Nothing Then
                    categoryInfo = New WorldBankCategoryInfo(worldBankPageInfo.pageNumber, worldBankPageInfo.pages, vsURL)

                    categoryInfo.link = indicatorInfo.indicatorId
                    categoryInfo.description = indicatorInfo.indicatorName & "(" & indicatorInfo.indicatorId & ")"
                    categoryInfo.parent = parentId
                    cachedCategoryInfo.Add(categoryId, categoryInfo)
                Else
                    If parentId >= 0 Then
                        If categoryInfo.parent <> parentId Then
                            SetCategoryState(categoryInfo.parent, -1)

                            categoryInfo.parent = parentId
                        End If


                    End If
                End If

            End While
        End If
        Return True
    End Function

    ''' <summary>
    ''' Centres the separate progress form over the owner window, shows it as owned by that window,
    ''' and resets the bar to run from 1 to viTotal; ownerWindow must be set first.
    ''' </summary>
    Public Sub ShowProgressWindow(vsText As String, viTotal As Integer)

        If mfrmProgressBar Is Nothing Then
            mfrmProgressBar = New frmProgressBar
        End If
        mfrmProgressBar.StartPosition = FormStartPosition.Manual

        ' The / divisions give Doubles, which Option Strict Off converts to Integer with banker's
        ' rounding when the Point is built.
        mfrmProgressBar.Location = New Point(
        ownerWindow.Location.X + (ownerWindow.Width - mfrmProgressBar.Width) / 2,
        ownerWindow.Location.Y + (ownerWindow.Height - mfrmProgressBar.Height) / 2)

        mfrmProgressBar.Show(ownerWindow)
        mfrmProgressBar.Label1.Text = vsText
        mfrmProgressBar.ProgressBar1.Minimum = 1
        mfrmProgressBar.ProgressBar1.Maximum = viTotal
        mfrmProgressBar.ProgressBar1.Step = 1
        mfrmProgressBar.ProgressBar1.Value = 1
        ' DoEvents lets the form paint while parsing continues on the UI thread; it also
        ' dispatches pending input, so UI handlers may run before this returns.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Uses the owner window's own label and bar instead of a separate form, making both visible
    ''' and centring them in its client area with integer division. The bar is brought to the front
    ''' last, so it sits above the label where they overlap.
    ''' </summary>
    Public Sub ShowProgressBar(vsText As String, viTotal As Integer)
        With ownerWindow.Label1
            .Text = vsText
            .Visible = True
            Dim rect = ownerWindow.ClientRectangle
            .Location = New Point((rect.Width - .Width) \ 2, (rect.Height - .Height) \ 2)
            .BringToFront()
        End With
        With ownerWindow.ProgressBar1
            .Minimum = 1
            .Maximum = viTotal
            .Step = 1
            .Value = 1
            .Visible = True
            Dim rect = ownerWindow.ClientRectangle
            .Location = New Point((rect.Width - .Width) \ 2, (rect.Height - .Height) \ 2)
            .BringToFront()

        End With
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Advances the separate form's bar by one; Increment stops at Maximum, and the call does
    ''' nothing before ShowProgressWindow has created the form.
    ''' </summary>
    Public Sub IncrementProgressWindow()
        If mfrmProgressBar IsNot Nothing Then
            mfrmProgressBar.ProgressBar1.Increment(1)

            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Advances the embedded bar; unlike IncrementProgressWindow it has no Nothing check and needs
    ''' ownerWindow set.
    ''' </summary>
    Public Sub IncrementProgressBar()
        With ownerWindow.ProgressBar1
            .Increment(1)
            Application.DoEvents()
        End With
    End Sub
    ''' <summary>
    ''' Hides the form but keeps it, so the next ShowProgressWindow reuses it.
    ''' </summary>
    Public Sub HideProgressWindow()
        If mfrmProgressBar IsNot Nothing Then
            mfrmProgressBar.Hide()
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Sends both controls back and hides them, undoing ShowProgressBar.
    ''' </summary>
    Public Sub HideProgressBar()
        With ownerWindow.Label1
            .SendToBack()
            .Visible = False
        End With

        With ownerWindow.ProgressBar1
            .SendToBack()
            .Visible = False
        End With

        Application.DoEvents()
    End Sub


    ' start of in indicator array,  which 'data' contains country nam,eexpand as needed
    ' at the start of tha array, 
    Public Function ReadIndicatorsArray(parentId As Integer, srcId As Integer, vsURL As String, ByRef worldBankPageInfo As WorldBankPageInfo, Optional topicId As Integer = Nothing,
                                        Optional ByRef indicatorsInfo As Hashtable = Nothing, Optional showAllCountries As Boolean = True,
    Optional countryId As String = Nothing, Optional showTopicsBySource As Boolean = False, Optional showIndicatorsOnly As Boolean = False, Optional ByRef topics As Hashtable = Nothing) As Boolean
        ' Expects t on the array's opening bracket and returns with t on its closing bracket.
        ' indicatorsInfo must not be Nothing, since each indicator is added to it by id with the
        ' first occurrence winning. Topics found by ReadIndicatorsInfo go into the shared topics
        ' table.
        If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
            Return False
        End If
        Dim indicatorNo As Integer = 0
        ' Computes the number of records on this page for the progress bar. Page 3 with 50 per
        ' page and a total of 120 gives count 150 and start 101; count is clamped to 120, so
        ' totalRecords is 20.
        Dim count As Integer = worldBankPageInfo.pageNumber * worldBankPageInfo.perPage
        Dim startIndx As Integer = count - (worldBankPageInfo.perPage - 1)
        If count > worldBankPageInfo.total Then count = worldBankPageInfo.total
        Dim totalRecords As Integer = count - startIndx + 1
        Dim foundProgressBar As Boolean = False
        Dim cnt As Integer = 0

        Do
            ReadToken()

            ' Position right after the element's opening brace, used as the series' sort key.
            Dim startPos As Long = j.GetPosition()
            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            Dim indicatorInfo As New WorldBankIndicatorsInfo

            If Not ReadIndicatorsInfo(parentId, srcId, indicatorInfo, topics) Then
                Return False
            End If

            Dim indicators As WorldBankIndicatorsInfo
            indicators = CType(indicatorsInfo(indicatorInfo.indicatorId), WorldBankIndicatorsInfo)

            If indicators Is Nothing Then
                indicatorsInfo.Add(indicatorInfo.indicatorId, indicatorInfo)
            End If

            ' With neither flag set, categories or series are built here element by element; with
            ' either flag set, the caller builds categories from the collected tables.
            If (Not showTopicsBySource) And (Not showIndicatorsOnly) Then
                ' categories is the  source, then there is the topic, next is the indicator
                ' topic number by page
                indicatorNo += 1
                If countryId Is Nothing Then
                    ' The text source id is compared numerically with srcId under Option Strict
                    ' Off, so "2" equals 2. Indicators from other sources still advance
                    ' indicatorNo.
                    If indicatorInfo.indicatorSourceId = srcId Then
                        ' no pagging for category IDs
                        Dim categoryId As Integer =
                    400000000 + srcId * 1000000 +
                        topicId * 10000 +
                        worldBankPageInfo.pageNumber * 100 + indicatorNo

                        ' The id packs source, topic, page and position: source 2, topic 3, page 1
                        ' and the fourth element give 400000000 + 2000000 + 30000 + 100 + 4 =
                        ' 402030104.
                        Dim categoryInfo As WorldBankCategoryInfo
                        categoryInfo = cachedCategoryInfo(categoryId)
                        If (categoryInfo Is Nothing) Then
                            categoryInfo = New WorldBankCategoryInfo(worldBankPageInfo.pageNumber, worldBankPageInfo.pages, vsURL)
                            categoryInfo.link = indicatorInfo.indicatorId
                            categoryInfo.description = indicatorInfo.indicatorName & "(" & indicatorInfo.indicatorId & ")"
                            categoryInfo.parent = parentId

                            cachedCategoryInfo.Add(categoryId, categoryInfo)
                        Else
                            If parentId >= 0 Then
                                If categoryInfo.parent <> parentId Then
                                    SetCategoryState(categoryInfo.parent, -1)
                                    categoryInfo.parent = parentId
                                End If
                            End If
                        End If
                    End If
                Else

                    If indicatorInfo.indicatorSourceId = srcId Then
                        ' no pagging for this, if user selects a country then it retunes data for all pages
                        ' With country only ,display all of these indicators for that country
                        If Not foundProgressBar Then
                            ' The first matching element shows the embedded progress bar and later
                            ' ones advance it; cnt counts them so the bar can hide at
                            ' totalRecords.
                            foundProgressBar = True

                            ShowProgressBar("Please wait...", totalRecords)
                            cnt = 1
                        Else
                            IncrementProgressBar()
                            cnt += 1
                        End If

                        ' show all of these indicators for that country
                        Dim seriesInfo As New WorldBankSeriesInfo


                        ' The key is countryId + "/" + indicator id, so the same indicator gets a
                        ' separate series for each country.
                        seriesInfo.indicatorId = countryId + "/" + indicatorInfo.indicatorId

                        seriesInfo.indicatorName = indicatorInfo.indicatorName
                        seriesInfo.countryId = countryId
                        seriesInfo.indicatorName = indicatorInfo.indicatorName
                        seriesInfo.indicatorNote = indicatorInfo.indicatorNote
                        If IsIndicatorAvailableForCountry(countryId, indicatorInfo.indicatorId) Then
                            seriesInfo.isAvailableForCountry = True
                        Else
                            seriesInfo.isAvailableForCountry = False
                        End If
                        Dim seriesObj = cachedSeriesInfo(seriesInfo.indicatorId)
                        If seriesObj Is Nothing Then
                            seriesInfo.parent = parentId
                            seriesInfo.location = startPos
                            cachedSeriesInfo.Add(seriesInfo.indicatorId, seriesInfo)
                        Else
                            If parentId >= 0 Then
                                If seriesObj.parent <> parentId Then
                                    SetCategoryState(seriesObj.parent, -1)
                                    seriesObj.parent = parentId
                                End If
                            End If
                            ' An existing series only has its location moved to this element's
                            ' position.
                            seriesObj.location = startPos
                        End If
                        ' Hides the bar when cnt reaches totalRecords; the test runs only for
                        ' elements of the requested source.
                        If foundProgressBar And cnt >= totalRecords Then
                            HideProgressBar()

                        End If


                    End If
                End If
            End If

        Loop

        Return True
    End Function

    ''' <summary>
    ''' Reads [ header, [ indicator, ... ] ] into series entries keyed by bare indicator id through
    ''' ReadAllIndicatorsArray, and returns True on EOF or at the outer closing bracket.
    ''' </summary>
    Public Function ReadAllIndicatorsReply() As Boolean

        ReadToken()

        Do
            If t = JsonTokenType.JSON_EOF Then
                Exit Do
            End If

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If

            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If

                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If

                Dim worldBankPageInfo As New WorldBankPageInfo

                If Not ReadPageInfo(worldBankPageInfo) Then
                    Return False
                End If

                ReadToken()

                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If

                worldBankPageInfo.pages = 1

                ' Called with t on the array's opening bracket; ReadAllIndicatorsArray starts by
                ' reading the first element's opening brace.
                ReadAllIndicatorsArray()
            Loop

        Loop

        Return True
    End Function

    ''' <summary>
    ''' Reads each element's fields into locals and caches them as a WorldBankSeriesInfo under the
    ''' indicator id, unless that id is already cached; returns with t on the array's closing
    ''' bracket. Each field must be one of the handled names, since no branch skips other values.
    ''' </summary>
    Public Function ReadAllIndicatorsArray() As Boolean

        Do
            ReadToken()
            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            ' Starts as "0" through implicit conversion, so an object without an id field is
            ' cached under "0".
            Dim indicatorId As String = 0
            Dim indicatorName As String = Nothing
            Dim source As String = Nothing
            Dim sourceNote As String = Nothing
            Dim sourceOrganization As String = Nothing

            Do
                ReadToken()

                If (t = JsonTokenType.JSON_OBJECT_END) Then
                    Exit Do
                End If
                If (t <> JsonTokenType.JSON_FIELDNAME) Then
                    Return False
                End If
                If (val = "id") Then
                    ReadToken()
                    If (t <> JsonTokenType.JSON_STRING) Then
                        Return False
                    End If
                    indicatorId = CStr(val)
                ElseIf (val = "name") Then
                    ReadToken()
                    If (t <> JsonTokenType.JSON_STRING) Then
                        Return False
                    End If
                    indicatorName = CStr(val)
                ElseIf (val = "source") Then
                    ' The source object is skipped whole, so indicatorSourceId receives Nothing
                    ' below.
                    j.SkipValue()
                ElseIf (val = "sourceNote") Then
                    ReadToken()
                    If (t <> JsonTokenType.JSON_STRING) Then
                        Return False
                    End If
                    sourceNote = CStr(val)
                ElseIf (val = "sourceOrganization") Then
                    ReadToken()
                    If (t <> JsonTokenType.JSON_STRING) Then
                        Return False
                    End If
                    sourceOrganization = CStr(val)
                ElseIf (val = "topics") Then
                    j.SkipValue()
                End If

            Loop
            Dim indicatorInfo As New WorldBankSeriesInfo
            indicatorInfo.indicatorId = indicatorId
            indicatorInfo.indicatorName = indicatorName
            indicatorInfo.indicatorSourceId = source
            indicatorInfo.indicatorSourceOrg = sourceOrganization
            indicatorInfo.indicatorNote = sourceNote
            ' An existing entry is kept unchanged, so the first reply to cache an id wins.
            Dim seriesObj = cachedSeriesInfo(indicatorInfo.indicatorId)
            If seriesObj Is Nothing Then
                cachedSeriesInfo.Add(indicatorInfo.indicatorId, indicatorInfo)
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Registers one country's series under "country/indicator" with a synthetic location. parentId
    ''' + locationIndx orders the series under one parent by locationIndx; for example, parent
    ''' 402030104 with index 3 gives 402030107. Returns True in every case.
    ''' </summary>
    Public Function GetIndicatorByCountry(parentId As Integer, indicatorId As String, countryId As String, locationIndx As Integer) As Boolean
        Dim seriesObj = cachedSeriesInfo(countryId + "/" + indicatorId)
        Dim seriesInfo As New WorldBankSeriesInfo

        seriesInfo.indicatorId = countryId + "/" + indicatorId

        Dim startPos As Integer
        startPos = parentId + locationIndx
        seriesInfo.location = startPos
        ' Lookup and insert use the country/indicator id, so each country gets its own series. An
        ' existing entry only has its parent and location updated.
        If seriesObj Is Nothing Then
            seriesInfo.parent = parentId
            cachedSeriesInfo.Add(seriesInfo.indicatorId, seriesInfo)
        Else

            If parentId >= 0 Then
                If seriesObj.parent <> parentId Then
                    SetCategoryState(seriesObj.parent, -1)
                    seriesObj.parent = parentId
                End If
            End If
            seriesObj.location = seriesInfo.location

        End If
        Return True
    End Function
    'indicator code list response
    ' note if countryid null (earlier on json extraction the API did not need point the new json,
    ',  this is fixed


    '    "source":{ "id": "83",  "value": "Global Development Finance" },
    '"sourceNote": "External debt is debt that has a maturity of more ... debt Data System (DDS) database, World Bank..
    '"sourceOrganization": "World Bank, ... staff estimates",
    '"topics":[ {"id": "16",  "value": "External Debt "} ]
    Public Function ReadIndicatorsInfo(parentId As Integer, srcId As Integer,
                                        Optional ByRef indicatorsInfo As WorldBankIndicatorsInfo = Nothing,
                                        Optional ByRef topics As Hashtable = Nothing) As Object
        ' Reads one indicator object after its opening brace, up to the closing brace. It fills
        ' indicatorsInfo when one is given and adds each new topic to topics when that table is
        ' given; a topic id already in the table keeps its first name.
        Dim location As Long = j.GetPosition()
        ' Starts as "0" through implicit conversion, so an object without an id yields "0".
        Dim indicatorId As String = 0
        Dim indicatorName As String = Nothing
        Dim sourceId As String = Nothing
        ' name "sourceOrganization": "Global Development Finance",
        ' "value": "Green Book 2014" },
        Dim sourceValue As String = Nothing
        Dim indicatorNote As String = Nothing
        Dim indicatorSourceOrg As String = Nothing
        Dim topicId As String = Nothing
        Dim topicValue As String = Nothing

        Do
            ReadToken()

            If (t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If

            ' Expected JSON_FIELDNAME
            If (t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If

            If (val = "id") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                indicatorId = CStr(val)
            ElseIf (val = "name") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                indicatorName = CStr(val)
            ElseIf (val = "source") Then
                ' Consumes the source object's opening brace without checking it, then compares
                ' field names directly; the source's value is read only to pass over it.
                ReadToken()

                ' Read indicator source ID, discard its name
                Do
                    ReadToken()

                    If (t = JsonTokenType.JSON_OBJECT_END) Then

                        Exit Do
                    End If
                    If (val = "id") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then

                            Return False
                        End If
                        sourceId = CStr(val)

                    ElseIf (val = "value") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then

                            Return False
                        End If
                    End If
                Loop

            ElseIf (val = "sourceNote") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then

                    Return False
                End If
                indicatorNote = CStr(val)

            ElseIf (val = "sourceOrganization") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then

                    Return False
                End If
                indicatorSourceOrg = CStr(val)

            ElseIf (val = "topics") Then
                ' Topics must be an array, possibly empty; an empty one ends the loop at the first
                ' token. Each topic object is handled as it closes: its id and value have been
                ' read by then, and it is added to topics.
                ReadToken()
                If (t <> JsonTokenType.JSON_ARRAY_BEGIN) Then
                    Return False
                End If
                ReadToken()

                ' Read topic ids and names
                Do
                    If (t = JsonTokenType.JSON_ARRAY_END) Then
                        Exit Do
                    End If

                    ' Reads the next field name or closing brace; the opening brace of the next
                    ' topic object also passes through here because it matches no branch.
                    ReadToken()
                    If (t = JsonTokenType.JSON_ARRAY_END) Then
                        Exit Do
                    End If
                    If (t = JsonTokenType.JSON_ARRAY_BEGIN) Then
                        Exit Do
                    End If
                    If (val = "id") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then

                            Return False
                        End If
                        topicId = CStr(val)

                    ElseIf (val = "value") Then
                        ReadToken()
                        If (t <> JsonTokenType.JSON_STRING) Then

                            Return False
                        End If

                        topicValue = CStr(val)
                    End If

                    If (t = JsonTokenType.JSON_OBJECT_END) Then
                        If (topicId IsNot Nothing And topics IsNot Nothing) Then
                            Dim topicinfo As WorldBankTopicInfo
                            topicinfo = CType(topics(topicId), WorldBankTopicInfo)
                            ' add new topicinfo
                            If topicinfo Is Nothing Then
                                topicinfo = New WorldBankTopicInfo
                                topicinfo.topicId = topicId
                                topicinfo.topicName = topicValue
                                topics.Add(topicId, topicinfo)
                            End If


                        End If
                    End If

                Loop


            Else
                ' Unknown fields have their value consumed with one token, so they must be
                ' scalars.
                ReadToken()
            End If
        Loop

        ' The indicator fields are copied only at the closing brace, so a False return part-way
        ' through leaves indicatorsInfo as the caller passed it.
        If (indicatorsInfo IsNot Nothing) Then
            indicatorsInfo.location = location

            indicatorsInfo.indicatorId = indicatorId
            indicatorsInfo.indicatorName = indicatorName
            indicatorsInfo.indicatorSourceId = sourceId
            indicatorsInfo.indicatorSourceOrg = indicatorSourceOrg
            indicatorsInfo.indicatorNote = indicatorNote

        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads a search reply made of a header object read by ReadPageInfo, followed by an object
    ''' whose concept array leads through ReadSearchIndicatorArray, ReadSearchSeries and
    ''' ReadSearchIndicatorInfo to categories. In the expected layout the nested readers return with
    ''' t on the concept array's closing bracket, which ends this loop after one pass.
    ''' </summary>
    Public Function ReadSearchIndicatorReply(parentId As Integer) As Object

        ReadToken()
        Do

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If

            If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
                Return False
            End If
            Dim worldBankPageInfo As New WorldBankPageInfo
            If Not ReadPageInfo(worldBankPageInfo) Then
                Return False
            End If
            'point at beginning of array of indicators
            ReadToken()
            If t <> JsonTokenType.JSON_OBJECT_BEGIN Then

                Return False
            End If
            ReadSearchIndicatorArray(parentId, worldBankPageInfo)
        Loop
        Return True

    End Function

    ''' <summary>
    ''' Walks the fields of the body object. Timing and id fields are skipped whole, and a concept
    ''' array goes to ReadSearchSeries. Returns at the first closing bracket or brace it reads.
    ''' </summary>
    Public Function ReadSearchIndicatorArray(parentId As Integer, worldBankPageInfo As WorldBankPageInfo) As Boolean
        If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
            Return False
        End If


        Dim indicatorNo As Integer = 0
        Do
            ReadToken()

            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do
            End If
            If t = JsonTokenType.JSON_OBJECT_END Then
                Exit Do
            End If

            If (t <> JsonTokenType.JSON_FIELDNAME) Then

                Return False
            End If
            ' "ETIME":"1.02425P+12", 
            If (val = "ETime") Then
                j.SkipValue()
            ElseIf (val = "STime") Then
                j.SkipValue()
            ElseIf (val = "id") Then
                j.SkipValue()

            ElseIf (val = "concept") Then
                ReadToken()
                If t <> JsonTokenType.JSON_ARRAY_BEGIN Then

                    Return False
                End If
                'points to array of json objects of indicatorinfo
                ReadSearchSeries(parentId)
                indicatorNo = 0

            End If

        Loop
        Return True
    End Function
    ''' <summary>
    ''' Reads the first object of a concept array, skips its id and hands its variable array to
    ''' ReadSearchIndicatorInfo; returns with t on that object's closing brace.
    ''' </summary>
    Public Function ReadSearchSeries(parentId As Integer) As Boolean

        ReadToken()
        If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
            Return False
        End If

        Do
            ReadToken()
            If t = JsonTokenType.JSON_OBJECT_END Then
                Exit Do
            End If

            If (t <> JsonTokenType.JSON_FIELDNAME) Then

                Return False

            End If
            'ignore id
            If (val = "id") Then
                j.SkipValue()

            ElseIf (val = "variable") Then
                ReadToken()
                If t <> JsonTokenType.JSON_ARRAY_BEGIN Then

                    Return False

                End If

                ReadSearchIndicatorInfo(parentId)

            End If
        Loop

        Return True
    End Function
    'name and id denote a category in the above array
    'beginning of a category
    Public Function ReadSearchIndicatorInfo(parentId As Integer)
        ' Reads the objects of a variable array, each with an id and a one-object metatype array
        ' whose value field becomes the display name, and stores each as category 400000000 +
        ' position, so the third object becomes 400000003. The position restarts at 0 on each
        ' call.
        Dim indicatorId As String = Nothing
        Dim indicatorName As String = Nothing
        Dim indicatorNo As Integer = 0
        Do
            ReadToken()
            If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
                Exit Do
            End If

            Dim currentLocation As Long = j.GetPosition()
            If t = JsonTokenType.JSON_OBJECT_END Then

                Return False
            End If
            If t = JsonTokenType.JSON_ARRAY_END Then
                Exit Do

            End If

            Do
                ReadToken()
                If t = JsonTokenType.JSON_OBJECT_END Then
                    Exit Do
                End If

                If (t <> JsonTokenType.JSON_FIELDNAME) Then

                    Return False
                End If
                If (val = "id") Then
                    ReadToken()
                    If (t <> JsonTokenType.JSON_STRING) Then

                        Return False
                    End If
                    indicatorId = CStr(val)


                ElseIf (val = "name") Then
                    ' The object's own name is skipped; the display name comes from metatype
                    ' instead.
                    j.SkipValue()
                ElseIf (val = "metatype") Then
                    ' Metatype must be an array holding one object and then the array's closing
                    ' bracket, or the method returns False.
                    ReadToken()
                    If (t <> JsonTokenType.JSON_ARRAY_BEGIN) Then

                        Return False
                    End If
                    ReadToken()
                    If (t <> JsonTokenType.JSON_OBJECT_BEGIN) Then

                        Return False
                    End If
                    ReadToken()
                    If (t <> JsonTokenType.JSON_FIELDNAME) Then

                        Return False
                    End If
                    Do
                        ReadToken()
                        If (val = "id") Then
                            j.SkipValue()
                        ElseIf (val = "value") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then

                                Return False
                            End If
                            indicatorName = CStr(val)
                        End If

                        If (t = JsonTokenType.JSON_OBJECT_END) Then
                            Exit Do
                        End If


                    Loop
                    ReadToken()
                    If (t <> JsonTokenType.JSON_ARRAY_END) Then
                        Return False

                    End If

                End If
            Loop
            indicatorNo += 1
            Dim categoryId As Integer = 400000000 + indicatorNo
            Dim categoryInfo As WorldBankCategoryInfo
            categoryInfo = cachedCategoryInfo(categoryId)

            If categoryInfo Is Nothing Then
                categoryInfo = New WorldBankCategoryInfo(1, 1, "")

                categoryInfo.link = indicatorId
                ' The description uses "name (id)" with a space, unlike the "name(id)" form of the
                ' other indicator builders.
                categoryInfo.description = indicatorName & " (" & indicatorId & ")"
                categoryInfo.parent = parentId
                cachedCategoryInfo.Add(categoryId, categoryInfo)

            Else
                ' Unlike the other builders, an existing entry is always re-parented: its old
                ' parent's location is set to -1 even when the parent is unchanged, and its link
                ' and description are replaced.
                If parentId >= 0 Then

                    SetCategoryState(categoryInfo.parent, -1)
                    categoryInfo.link = indicatorId
                    categoryInfo.description = indicatorName & " (" & indicatorId & ")"
                    categoryInfo.parent = parentId

                End If


            End If

        Loop
        Return True
    End Function


    '   ReadTopicsReply
    '
    'Back bank does not put last page partially filled with data, (do not pad the last page with empty items)
    Public Function ReadTopicsReply(parentId As Integer, Optional sourceID As Integer = 2, Optional allCountries As Boolean = True) As Object
        ' Reads [ header, [ topic, ... ] ] with the same nested levels as ReadSourcesReply,
        ' turning topic objects into categories under parentId. The stream must reach EOF after
        ' the closing bracket for a True result.
        Dim indicatorNo As Integer = 0

        ReadToken()

        Do
            If t = JsonTokenType.JSON_EOF Then
                Exit Do
            End If
            If t <> JsonTokenType.JSON_ARRAY_BEGIN Then
                Return False
            End If
            If t = JsonTokenType.JSON_ARRAY_END Then
                ' empty array
                Exit Do
            End If
            Do
                If t = JsonTokenType.JSON_OBJECT_BEGIN Then
                    Exit Do
                End If
                ReadToken()
                If t = JsonTokenType.JSON_ARRAY_END Then
                    Exit Do
                End If
                If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                    Exit Do
                End If

                Do
                    If t = JsonTokenType.JSON_ARRAY_END Then
                        Exit Do
                    End If
                    If t = JsonTokenType.JSON_ARRAY_BEGIN Then
                        Exit Do
                    End If

                    If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
                        Return False
                    End If
                    Dim foundReference As Boolean = False
                    ' Starts as "0", so a topic without an id is numbered as if its id were 0.
                    Dim indicatorId As String = 0
                    Dim indicatorValue As String = Nothing
                    Dim sourceNote As String = Nothing
                    Do
                        ReadToken()
                        If (t = JsonTokenType.JSON_OBJECT_END) Then
                            Exit Do
                        End If
                        If (t <> JsonTokenType.JSON_FIELDNAME) Then
                            Return False
                        End If
                        If (val = "id") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then
                                Return False
                            End If
                            indicatorId = CStr(val)

                        ElseIf (val = "value") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then
                                Return False
                            End If
                            indicatorValue = CStr(val)

                        ElseIf (val = "sourceNote") Then
                            ReadToken()
                            If (t <> JsonTokenType.JSON_STRING) Then
                                Return False
                            End If
                            ' Reading sourceNote triggers registration, so id and value must come
                            ' before it in each object.
                            foundReference = True
                        Else
                            j.SkipValue()
                        End If
                        If foundReference = True Then
                            indicatorNo += 1
                            ' With Option Strict Off, text + Integer is numeric addition, so id
                            ' "3" with parentId 100 for the second topic gives 3 + 100 + 2 = 105;
                            ' non-numeric id text makes the conversion throw. Without allCountries
                            ' the result moves up by 300000000.
                            Dim iLocation As Integer = indicatorId + parentId + indicatorNo
                            If Not allCountries Then
                                ' add different subtree
                                iLocation += 300000000
                            End If
                            Dim categoryInfo As WorldBankCategoryInfo
                            categoryInfo = CType(cachedCategoryInfo(iLocation), WorldBankCategoryInfo)


                            ' add new indicator
                            If categoryInfo Is Nothing Then
                                categoryInfo = New WorldBankCategoryInfo(1, 1, "")
                                categoryInfo.description = indicatorValue

                                categoryInfo.parent = parentId
                                categoryInfo.link = indicatorId
                                cachedCategoryInfo.Add(iLocation, categoryInfo)

                            Else
                                If parentId >= 0 Then
                                    If categoryInfo.parent <> parentId Then
                                        SetCategoryState(categoryInfo.parent, -1)

                                        categoryInfo.parent = parentId
                                    End If


                                End If
                            End If
                        End If
                    Loop
                    ' Moves past the closing brace to the next object or to the array's closing
                    ' bracket.
                    ReadToken()
                Loop
            Loop

            ' Reads what follows the outer closing bracket, normally EOF.
            ReadToken()
        Loop
        If t <> JsonTokenType.JSON_EOF Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads one object of id, name and link. The id must be a number token and other fields are
    ''' skipped whole. sourceId is set to -1 before reading, so the result is True only when an id
    ''' of 0 or more was read.
    ''' </summary>
    Private Function ReadSource(ByRef sourceId As Integer, ByRef sourceDescription As String, ByRef sourceLink As String) As Boolean

        ReadToken()
        If t <> JsonTokenType.JSON_OBJECT_BEGIN Then
            Return False
        End If

        sourceId = -1

        Do
            ReadToken()

            If (t = JsonTokenType.JSON_OBJECT_END) Then
                Exit Do
            End If
            If (t <> JsonTokenType.JSON_FIELDNAME) Then
                Return False
            End If
            If (val = "id") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_NUMBER) Then
                    Return False
                End If
                sourceId = CInt(val)
            ElseIf (val = "name") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                sourceDescription = CStr(val)
            ElseIf (val = "link") Then
                ReadToken()
                If (t <> JsonTokenType.JSON_STRING) Then
                    Return False
                End If
                sourceLink = CStr(val)
            Else
                j.SkipValue()
            End If
        Loop

        Return (sourceId >= 0)

    End Function

    ''' <summary>
    ''' Adds a category only when the id is new, with location -1 so that GetCategoryState reports
    ''' 0. An existing id is left untouched and the result is False.
    ''' </summary>
    Public Function AddCategory(categoryId As Integer, ByVal description As String, Optional parentId As Integer = -1) As Boolean
        Dim categoryInfo As WorldBankCategoryInfo
        categoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo Is Nothing Then
            categoryInfo = New WorldBankCategoryInfo(1, 1, "")
            categoryInfo.location = -1
            categoryInfo.parent = parentId
            categoryInfo.description = description

            cachedCategoryInfo.Add(categoryId, categoryInfo)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' For every category, follows parent links until an id has no cached entry; the last cached id
    ''' on that walk is its top. When two categories reach different tops DebugBreak runs and the
    ''' later top wins. An empty table gives -1, and parent links must not form a cycle or the walk
    ''' never ends.
    ''' </summary>
    Public Function GetRootCategory() As Integer
        Dim e As IDictionaryEnumerator = cachedCategoryInfo.GetEnumerator()
        Dim categoryInfo As WorldBankCategoryInfo = Nothing
        Dim idAtRoot As Integer = -1

        While (e.MoveNext())
            Dim catId As Integer = CInt(e.Key())
            Dim nextId As Integer = Nothing
            Dim lastId As Integer = Nothing

            categoryInfo = CType(e.Value, WorldBankCategoryInfo)
            ' Example: with 402030104 under 402000000 and that under -1, the walk visits both,
            ' fails at -1 and records 402000000.
            Do
                lastId = catId
                catId = categoryInfo.parent
                categoryInfo = CType(cachedCategoryInfo(catId), WorldBankCategoryInfo)
            Loop While (categoryInfo IsNot Nothing)

            If (idAtRoot >= 0 And lastId <> idAtRoot) Then
                DebugBreak()
            End If
            idAtRoot = lastId
        End While
        Return idAtRoot
    End Function

    ''' <summary>
    ''' Copies the page count and page number from the header onto the category; returns False when
    ''' the id is not cached.
    ''' </summary>
    Public Function SetCategoryPageInformation(categoryId As Integer, pageInfo As WorldBankPageInfo) As Boolean
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            categoryInfo.pageCount = pageInfo.pages
            categoryInfo.pageNumber = CInt(pageInfo.pageNumber)
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' An unknown id reports page 1.
    ''' </summary>
    Public Function GetCategoryPageNo(categoryId As Integer) As Integer
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            Return categoryInfo.pageNumber
        End If
        Return 1
    End Function
    ''' <summary>
    ''' An unknown id reports one page.
    ''' </summary>
    Public Function GetCategoryPageCount(categoryId As Integer) As Integer
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            Return categoryInfo.pageCount
        End If
        Return 1
    End Function
    ''' <summary>
    ''' Returns 1 for a cached category with location 0 or more, 0 when its location is negative,
    ''' and -1 when the id is not cached.
    ''' </summary>
    Public Function GetCategoryState(categoryid As Integer) As Integer
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryid)
        If categoryInfo IsNot Nothing Then
            If (categoryInfo.location >= 0) Then
                Return 1
            Else
                Return 0
            End If
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Sets location, 0 by default, which GetCategoryState reports as 1; the builders pass -1 for a
    ''' parent that loses a child. Unknown ids are ignored.
    ''' </summary>
    Public Sub SetCategoryState(categoryId As Integer, Optional ByVal location As Integer = 0)
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            categoryInfo.location = location
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 for an unknown id, the same value a detached category holds.
    ''' </summary>
    Public Function GetCategoryParent(categoryId As Integer) As Integer
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            Return categoryInfo.parent
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Returns -1 for an unknown id, the same value a category with location -1 returns.
    ''' </summary>
    Public Function GetCategoryLocation(categoryId As Integer) As Integer
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            Return categoryInfo.location
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Must run before the progress helpers that use the owner window.
    ''' </summary>
    Public Sub SetOwnerWindow(browserWindow As CategoryBrowserControl)
        ownerWindow = browserWindow
    End Sub

    ''' <summary>
    ''' Same re-parenting rule as the builders: the old parent's location is set to -1 before the
    ''' change, an unchanged parent is left alone, and unknown ids are ignored.
    ''' </summary>
    Public Sub SetCategoryParent(categoryId As Integer,
                                            parentId As Integer)
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            If categoryInfo.parent <> parentId Then
                SetCategoryState(categoryInfo.parent, -1)
                categoryInfo.parent = parentId
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets Parentid to -1 and returns Nothing for an unknown id.
    ''' </summary>
    Public Function GetCategoryDescription(categoryId As Integer,
                                            ByRef Parentid As Integer) As String
        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)

        If categoryInfo IsNot Nothing Then
            Parentid = categoryInfo.parent
            Return categoryInfo.description
        Else
            Parentid = -1
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown id; otherwise the link holds the indicator, topic or country
    ''' code stored by the builders.
    ''' </summary>
    Public Function GetCategoryLink(categoryId As Integer) As String

        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)
        If categoryInfo IsNot Nothing Then
            Return categoryInfo.link
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Fills the outputs for one category: its parent, description and page count, the child
    ''' categories whose origPageNumber equals viCurrentPage in Hashtable order, and the child
    ''' series sorted by location. An unknown id returns False and leaves every output unchanged;
    ''' empty child sets give zero-length arrays.
    ''' </summary>
    Public Function GetCategoryInfo(categoryid As Integer, ByRef parentId As Integer, ByRef description As String, ByRef categoryPath As String, viCurrentPage As Integer, ByRef childIds As Integer(),
                                    ByRef childDescriptions() As String, ByRef childSeriesNames() As String,
                                    ByRef childSeriesDescriptions() As String, ByRef totalPages As Integer,
                                    ByRef childSeriesAvailable() As Boolean) As Boolean

        Dim categoryInfo As WorldBankCategoryInfo = cachedCategoryInfo(categoryid)

        If (categoryInfo IsNot Nothing) Then
            parentId = categoryInfo.parent
            description = categoryInfo.description
            totalPages = categoryInfo.pageCount

            Dim tempChildrenList As New ArrayList()
            Dim e As IDictionaryEnumerator = cachedCategoryInfo.GetEnumerator()

            While (e.MoveNext())
                categoryInfo = CType(e.Value, WorldBankCategoryInfo)
                If (categoryInfo.parent = categoryid) Then
                    ' Child categories are filtered by page, while child series are not.
                    If categoryInfo.origPageNumber = viCurrentPage Then
                        tempChildrenList.Add(e.Key())
                    End If
                End If
            End While

            Dim saveSize As Integer = tempChildrenList.Count()
            ' A count of 0 gives an upper bound of -1, which is a valid zero-length array.
            ReDim childIds(saveSize - 1)
            ReDim childDescriptions(saveSize - 1)

            Dim i As Integer = 0
            For Each childId As Integer In tempChildrenList
                childIds(i) = childId
                categoryInfo = CType(cachedCategoryInfo(childId), WorldBankCategoryInfo)
                childDescriptions(i) = categoryInfo.description

                i = i + 1
            Next

            Dim seriesInfo As WorldBankSeriesInfo = Nothing

            e = cachedSeriesInfo.GetEnumerator()
            Dim orderedSeriesSorter As New SortedList
            While (e.MoveNext())
                seriesInfo = CType(e.Value, WorldBankSeriesInfo)
                If (seriesInfo.parent = categoryid) Then
                    ' SortedList keeps the series in ascending location, which is the reader
                    ' position or synthetic index the builders stored. Series sharing a parent
                    ' must have distinct locations, since SortedList.Add rejects a repeated key.
                    orderedSeriesSorter.Add(seriesInfo.location, e.Key())
                End If
            End While

            saveSize = orderedSeriesSorter.Count()

            ReDim childSeriesNames(saveSize - 1)

            'returns count name,  description and availability
            ReDim childSeriesDescriptions(saveSize - 1)
            ReDim childSeriesAvailable(saveSize - 1)

            i = 0
            Dim orderedSeriesEnum As IDictionaryEnumerator = orderedSeriesSorter.GetEnumerator()

            'build the child series info
            While (orderedSeriesEnum.MoveNext())
                Dim eItem = orderedSeriesEnum.Current
                Dim seriesId = eItem.Value

                childSeriesNames(i) = seriesId
                seriesInfo = cachedSeriesInfo(seriesId)

                Dim seriesDescription As String = Nothing
                ' In Visual Basic a Nothing string equals "", so a series with no country name
                ' falls back to its indicator name. This gives text such as "Burkina Faso -
                ' BF/FI.AST.CVLT.ZS" or "GDP - US/NY.GDP.MKTP.CD".
                If (seriesInfo.countryName <> "") Then
                    seriesDescription = seriesInfo.countryName
                Else
                    seriesDescription = seriesInfo.indicatorName

                End If

                childSeriesDescriptions(i) = seriesDescription + " - " + seriesInfo.indicatorId
                childSeriesAvailable(i) = seriesInfo.isAvailableForCountry
                i = i + 1
            End While

            ' The path is built only for a category that exists, so it is never Nothing here.
            categoryPath = GetCategoryPath(categoryid)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Walks up the parent links, prepending each description, so category C under B under A gives
    ''' "A &gt; B &gt; C"; an unknown id gives Nothing. Parent links must not form a cycle.
    ''' </summary>
    Public Function GetCategoryPath(categoryId As Integer, Optional ByVal delim As String = " > ") As String
        Dim path As String = Nothing
        Dim category As WorldBankCategoryInfo = cachedCategoryInfo(categoryId)

        While (category IsNot Nothing)
            If (path Is Nothing) Then
                path = category.description
            Else
                path = category.description & delim & path
            End If
            category = cachedCategoryInfo(category.parent)
        End While

        Return path
    End Function

    ''' <summary>
    ''' Reports the sizes of the series and category tables only.
    ''' </summary>
    Public Sub GetCachedObjectCounts(ByRef seriesCount As Integer, ByRef categoryCount As Integer)

        seriesCount = cachedSeriesInfo.Count()
        categoryCount = cachedCategoryInfo.Count()
    End Sub

    ''' <summary>
    ''' Creates both shared tables on first use; later calls leave them as they are.
    ''' </summary>
    Public Shared Sub InitializeTagGroupTable()
        If (TagGroupTable Is Nothing) Then
            TagGroupTable = New ArrayList()
            TagTable = New Hashtable()
        End If
    End Sub

    ''' <summary>
    ''' Linear search of the shared group list by id; returns Nothing when the id is absent.
    ''' </summary>
    Public Shared Function TagGroupLookup(groupId As String) As WorldBankTagGroupInfo

        InitializeTagGroupTable()
        For Each groupInfo As WorldBankTagGroupInfo In TagGroupTable
            If (groupInfo.tagGroupId = groupId) Then
                Return groupInfo
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Hashtable lookup by tag id; returns Nothing when the id is absent.
    ''' </summary>
    Public Shared Function TagLookup(tagId As String) As WorldBankTagInfo

        InitializeTagGroupTable()
        Dim tagInfo As WorldBankTagInfo = CType(TagTable(tagId), WorldBankTagInfo)

        Return tagInfo
    End Function


End Class
