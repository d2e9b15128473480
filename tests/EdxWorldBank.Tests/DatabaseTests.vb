' A database opened by the manager, reading the stand-in server's data.
Imports System.Runtime.InteropServices

Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test opens its own read-only database
    ''' and Dispose closes it.
    ''' </summary>
    Private ReadOnly db As IDatabase = New ServerDatabaseManager().OpenDb("World Development Indicators", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnlyMode, Nothing, Nothing, Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        db.Close()
    End Sub

    Private Shared Function Attributes(attr As Object) As String()
        ' Flattens the (row, 0) name and (row, 1) value attribute array into name=value strings in
        ' row order, skipping rows whose name is Nothing.
        Return Enumerable.Range(0, attr.GetLength(0)).Where(Function(i) attr(i, 0) IsNot Nothing).Select(Function(i) CStr(attr(i, 0)) & "=" & CStr(attr(i, 1))).ToArray()
    End Function

    <Fact>
    Public Sub ReadsASeries()
        Assert.Equal("World Development Indicators", db.GetSource())
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject("US/SP.POP.TOTL", Nothing, attr, vals, ids)
        Assert.Equal({"freq=A", "name=US/SP.POP.TOTL", "description=Population, total", "start=2017", "end=2022"}, Attributes(attr))
        ' Observation ids come newest first, and vals is parallel to them, so vals(0) is the value
        ' for 2022.
        Assert.Equal({"2022", "2021", "2020", "2019", "2018", "2017"}, CType(ids, String()))
        Assert.Equal({94627557.0, 101435280.0}, CType(vals, Double()).Take(2))
    End Sub

    <Fact>
    Public Sub ReadsTheAskedFrequency()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' The ?frequency=Q suffix of the object id asks for quarterly observations, and the freq
        ' attribute becomes Q.
        db.ReadObject("US/NY.GDP.MKTP.KD.ZG?frequency=Q", Nothing, attr, vals, ids)
        Assert.Contains("freq=Q", Attributes(attr))
        Assert.Equal({"2022Q4", "2022Q3", "2022Q2", "2022Q1"}, CType(ids, String()))
        Assert.Equal({1.76, 2.18, 1.76, 1.89}, CType(vals, Double()))
    End Sub

    <Fact>
    Public Sub ASeriesWithNoObservationsKeepsItsInitialAttributes()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        db.ReadObject("US/SP.POP.TOTL?frequency=M", Nothing, attr, vals, ids)
        ' Monthly observations are asked for and there are none, so the attributes keep their
        ' initial order (name, description, freq=A) rather than the filled-in order seen in
        ' ReadsASeries.
        Assert.Equal({"name=US/SP.POP.TOTL?frequency=M", "description=", "freq=A"}, Attributes(attr).Take(3))
        Assert.Empty(CType(ids, String()))
        Assert.Empty(CType(vals, Double()))
    End Sub

    <Fact>
    Public Sub AnErrorReplyBecomesACOMExceptionWithTheServersMessage()
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        ' The read is tried twice, and both attempts must throw the server's message, so an error
        ' reply served again from the URL cache still raises.
        For Each attempt In {"from the server", "from the URL cache"}
            Dim ex = Assert.Throws(Of COMException)(Sub() db.ReadObject("US/NO.SUCH.INDICATOR", Nothing, attr, vals, ids))
            Assert.Contains("The provided parameter value is not valid", ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub ReadsASeriesAttributes()
        Dim attr As Object = Nothing
        db.ReadObjectAttributes("GB/GC.DOD.TOTL.GD.ZS", Nothing, attr)
        Assert.Equal({"freq=A", "name=GB/GC.DOD.TOTL.GD.ZS", "description=Central government debt, total (% of GDP)", "start=2017", "end=2022"}, Attributes(attr))
    End Sub

    <Fact>
    Public Sub SearchesCountriesWhereTheIndicatorIsAvailable()
        ' The pattern matches any country for that indicator, regardless of case; only countries
        ' with a value come back, in no promised order, so the ids are sorted before comparing.
        db.SearchByAttributes("*/sp.pop.grow", "name")
        Dim found As New List(Of String)
        Dim objectId As String = Nothing, attr As Object = Nothing
        While db.SearchNext(objectId, attr)
            found.Add(objectId)
            Assert.Contains("description=Population growth (annual %)", Attributes(attr))
        End While
        ' SearchAbort ends the search once SearchNext has drained it.
        db.SearchAbort()
        Assert.Equal({"BR/SP.POP.GROW", "GB/SP.POP.GROW", "JP/SP.POP.GROW", "US/SP.POP.GROW"}, found.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ASearchOfMoreThanAHundredMatchesIsRefused()
        ' The wildcard alone is refused by SearchByAttributes itself, before any SearchNext is
        ' called.
        Dim ex = Assert.Throws(Of COMException)(Sub() db.SearchByAttributes("*", "name"))
        Assert.Contains("Too many indicators", ex.Message)
    End Sub

End Class
