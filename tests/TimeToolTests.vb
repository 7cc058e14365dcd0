Imports DalleTro.Tools

Public Class TimeToolTests
    ''' <summary>
    ''' Values are compared as unpadded strings, e.g. July as "7". Seconds are not checked.
    ''' </summary>
    Private Shared Sub AssertClock(ByVal Expected As DateTime)
        Assert.Equal(Expected.Year.ToString, TimeTool.SystemDate_Year)
        Assert.Equal(Expected.Month.ToString, TimeTool.SystemDate_Month)
        Assert.Equal(Expected.Day.ToString, TimeTool.SystemDate_Day)
        Assert.Equal(Expected.Hour.ToString, TimeTool.SystemTime_Hour)
        Assert.Equal(Expected.Minute.ToString, TimeTool.SystemTime_Minute)
    End Sub

    <Fact>
    Public Sub SetsAndReadsTheClock()
        Dim Value As New DateTime(2030, 7, 14, 9, 41, 0)
        ' True is IgnoreTimeZone, so the clock takes the value exactly as given.
        Assert.True(TimeTool.SetDateTime(Value, True))
        AssertClock(Value)

        ' Setting only the hour must leave the date as it was.
        TimeTool.SystemTime_Hour = "17"
        Assert.Equal("17", TimeTool.SystemTime_Hour)
        Assert.Equal("14", TimeTool.SystemDate_Day)

        ' Without IgnoreTimeZone the local time is turned into UTC.
        Assert.True(TimeTool.SetDateTime(Value))
        ' With the local offset subtracted, UTC+2 would turn 9:41 into 7:41.
        AssertClock(Value.AddHours(-TimeZone.CurrentTimeZone.GetUtcOffset(Value).TotalHours))
    End Sub
End Class
