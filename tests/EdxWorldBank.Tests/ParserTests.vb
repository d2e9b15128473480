' WorldBankParser reading replies written here, through JsonReader.
Public Class ParserTests

    ''' <summary>
    ''' The parser reads whatever the JsonReader holds, here the UTF-8 bytes of a reply written
    ''' inline.
    ''' </summary>
    Private Shared Function ParserOn(reply As String) As WorldBankParser
        Dim reader As New JsonReader()
        reader.AttachToData(Text.Encoding.UTF8.GetBytes(reply))
        Return New WorldBankParser(reader)
    End Function

    <Fact>
    Public Sub ReadsSourcesAndLooksThemUpByName()
        ' Replies are a two-element array: a paging header object, then the array of records.
        Dim parser = ParserOn("[{""page"":1,""pages"":1,""per_page"":100,""total"":2}," &
            "[{""id"":""2"",""name"":""World Development Indicators"",""url"":""""},{""id"":""11"",""name"":""Africa Development Indicators"",""url"":""""}]]")
        Dim sources As New ArrayList
        ' The sources are appended to the ArrayList as WorldBankSourceInfo objects. The parser
        ' also keeps them, which lets GetSourceId look them up by name afterwards.
        Assert.True(parser.ReadSourcesReply(0, sources))
        Assert.Equal({"2", "11"}, sources.Cast(Of WorldBankSourceInfo).Select(Function(s) s.sourceId))
        Assert.Equal("11", parser.GetSourceId("Africa Development Indicators"))
    End Sub

    <Fact>
    Public Sub ReadsAPagedHeader()
        Dim pageInfo As WorldBankPageInfo = Nothing
        ' per_page arrives as the string "25" and is still read as 25. pageNumber is passed
        ' through CInt to compare as an Integer.
        Assert.True(ParserOn("[{""page"":2,""pages"":3,""per_page"":""25"",""total"":61},[]]").ReadHeaderInfo(pageInfo))
        Assert.Equal({2, 3, 25, 61}, {CInt(pageInfo.pageNumber), pageInfo.pages, pageInfo.perPage, pageInfo.total})
    End Sub

    <Fact>
    Public Sub ReadsObservationsNewestFirstIntoASeries()
        ' Doubled braces are literal JSON braces for String.Format, where {0} is the date and {1}
        ' the raw value.
        Dim row = "{{""indicator"":{{""id"":""SP.POP.TOTL"",""value"":""Population, total""}},""country"":{{""id"":""US"",""value"":""United States""}}," &
                  """countryiso3code"":""USA"",""date"":""{0}"",""value"":{1},""unit"":"""",""obs_status"":"""",""decimal"":0}}"
        Dim parser = ParserOn("[{""page"":1,""pages"":1,""per_page"":3,""total"":3},[" &
            String.Format(row, "2021", "331.5") & "," & String.Format(row, "2020", "null") & "," & String.Format(row, "2019", "328") & "]]")
        Assert.True(parser.ReadIndicatorsDataReply())
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        parser.ReadSeriesFromCache(attr, vals, ids)
        ' freq is A for these yearly dates, and name joins the country id and indicator id. start
        ' and end are the earliest and latest dates, even though the rows came newest first.
        Assert.Equal({"freq=A", "name=US/SP.POP.TOTL", "description=Population, total", "start=2019", "end=2021"},
                     Enumerable.Range(0, 5).Select(Function(i) attr(i, 0) & "=" & attr(i, 1)))
        Assert.Equal({"2021", "2020", "2019"}, CType(ids, String()))
        ' The null value becomes NaN, and values and ids keep the reply's newest-first order.
        Assert.Equal({331.5, Double.NaN, 328}, CType(vals, Double()))
    End Sub

    <Fact>
    Public Sub NamesARowWithNoCountryIdAfterTheAggregateOfItsName()
        ' One reader is re-attached for two replies, so the countries read first are still known
        ' to the parser when the data reply is read.
        Dim reader As New JsonReader(), parser As New WorldBankParser(reader)
        reader.AttachToData(Text.Encoding.UTF8.GetBytes("[{""page"":1,""pages"":1,""per_page"":300,""total"":1}," &
            "[{""id"":""WLD"",""iso2Code"":""1W"",""name"":""World"",""region"":{""id"":""NA"",""value"":""Aggregates""}}]]"))
        Assert.True(parser.ReadCountriesReply(0, 1))
        reader.AttachToData(Text.Encoding.UTF8.GetBytes("[{""page"":1,""pages"":1,""per_page"":1,""total"":1},[{""indicator"":{""id"":""SP.POP.TOTL"",""value"":""Population, total""}," &
            """country"":{""id"":"""",""value"":""World""},""countryiso3code"":"""",""date"":""2021"",""value"":7.9,""unit"":"""",""obs_status"":"""",""decimal"":0}]]"))
        Assert.True(parser.ReadIndicatorsDataReply())
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        parser.ReadSeriesFromCache(attr, vals, ids)
        ' With no id in the row, the name falls back to the id of the country read earlier as
        ' "World", WLD.
        Assert.Equal("WLD/SP.POP.TOTL", attr(1, 1))
    End Sub

    <Fact>
    Public Sub ReadsTheIdAndMessageOfAnErrorReply()
        Dim code As Integer, message As String = Nothing
        ' An error reply is a one-element array holding a message list. The id there is the string
        ' "120", read as the integer 120.
        Assert.True(ParserOn("[{""message"":[{""id"":""120"",""value"":""The provided parameter value is not valid""}]}]").ReadErrorReply(code, message))
        Assert.Equal(120, code)
        Assert.Equal("The provided parameter value is not valid", message)
    End Sub

End Class
