Imports System.Threading
Imports SiMon_Classes

Public Class WebsocketDKParserTests

    ''' <summary>
    ''' Builds a cache that holds only the given points, so the parser can find them by sName.
    ''' </summary>
    Private Shared Function CacheWith(ParamArray dks As clsDataKonfig()) As clsCacheBase
        Dim cache As New clsCacheBase()
        For Each dk In dks
            cache.DKCacheAdd(dk, False)
        Next
        Return cache
    End Function

    ''' <summary>
    ''' Applies a parsed realtime message as the handler does: value, then its time.
    ''' </summary>
    Private Shared Function Apply(message As String, cache As clsCacheBase) As clsDataKonfig
        ' ParseRealTimeDK returns whether the message is usable and hands back the point, the
        ' value text, the time and the split parts through ByRef arguments.
        Dim dk As clsDataKonfig = Nothing, value As String = Nothing, stamp As Date, parts As String() = Nothing
        Assert.True(WebsocketDKParser.ParseRealTimeDK(message, cache, dk, value, stamp, parts))
        dk.LastValue = value
        dk.lastvalueupdate = stamp
        Return dk
    End Function

    <Fact>
    Public Sub RealtimeMessagesSetValuesTimeAndTrend()
        Dim temp As New clsDataKonfig With {.sName = "Temp", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        Dim cache = CacheWith(temp)

        ' "21,5" is read as 21.5 with the comma as decimal separator. course is the trend, and the
        ' very first value already gives 1.
        Apply("Temp|21,5|2024-02-01T10:00:00", cache)
        Assert.Equal(21.5, temp.lastvaluenumeric)
        Assert.Equal(New Date(2024, 2, 1, 10, 0, 0), temp.lastvalueupdate)
        Assert.Equal(1, temp.course)
        ' Falling from 21.5 to 20 gives -1, and the previous value moves into BeforeLastValue.
        Apply("Temp|20|2024-02-01T10:01:00", cache)
        Assert.Equal(-1, temp.course)
        ' BeforeLastValue is formatted in the current culture, so the comma is replaced before
        ' comparing.
        Assert.Equal("21.5", temp.BeforeLastValue.Replace(",", "."))
        ' A message without a time is still accepted. Receiving the same value 20 again sets
        ' course to 0.
        Apply("Temp|20", cache)
        Assert.Equal(0, temp.course)
    End Sub

    <Fact>
    Public Sub ValuesKeepTheirPipesAndUnknownKeysAreRejected()
        Dim text As New clsDataKonfig With {.sName = "Txt", .valuetyp = clsDataKonfig.DataKonfigTyp._String}
        Dim cache = CacheWith(text)
        Dim dk As clsDataKonfig = Nothing, value As String = Nothing, stamp As Date, parts As String() = Nothing
        ' Only the first "|" separates the key from the value. Any later pipes stay in the value.
        Assert.True(WebsocketDKParser.ParseRealTimeDK("Txt|a|b", cache, dk, value, stamp, parts))
        Assert.Equal("a|b", value)
        ' These are rejected: a key not in the cache, a message with no separator, and a known key
        ' against a cache that lacks it.
        Assert.False(WebsocketDKParser.ParseRealTimeDK("Other|1", cache, dk, value, stamp, parts))
        Assert.False(WebsocketDKParser.ParseRealTimeDK("Txt", cache, dk, value, stamp, parts))
        Assert.False(WebsocketDKParser.ParseRealTimeDK("Txt|1", New clsCacheBase(), dk, value, stamp, parts))
    End Sub

    <Fact>
    Public Sub IntegerValuesUseTheWholeLongRange()
        Dim counter As New clsDataKonfig With {.sName = "Count", .valuetyp = clsDataKonfig.DataKonfigTyp._Integer}
        ' 3,000,000,000 is beyond Int32's maximum of 2,147,483,647, so the integer value must be
        ' held as a Long.
        Apply("Count|3000000000", CacheWith(counter))
        Assert.Equal(3000000000L, counter.lastvalueint)
        ' A previous value above the Int32 range is kept as written.
        counter.BeforeLastValue = "4000000000"
        Assert.Equal("4000000000", counter.BeforeLastValue)
    End Sub

    <Fact>
    Public Sub FallbackIsHitWhenTheValueStaysAwayFromIt()
        ' The fallback value is 0. FallBackHit should fire only while the value stays different
        ' from it.
        Dim pump As New clsDataKonfig With {.sName = "Pump", .valuetyp = clsDataKonfig.DataKonfigTyp._Numeric, .FallBackWert = 0}
        Dim hit As New ManualResetEventSlim()
        AddHandler pump.FallBackHit, Sub(dk) hit.Set()
        pump.FallBackZeit = 1
        Apply("Pump|0", CacheWith(pump))
        ' While the value equals the fallback, no event fires within 1.5 seconds.
        Assert.False(hit.Wait(1500))
        Apply("Pump|5", CacheWith(pump))
        ' Each Apply builds a new cache, but the same pump object receives the value. Moving it to
        ' 5 fires the event within 5 seconds.
        Assert.True(hit.Wait(5000))
    End Sub
End Class
