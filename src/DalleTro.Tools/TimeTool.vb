' Reads and changes the device clock on Windows CE through two native calls in coredll.dll that
' exchange a SYSTEMTIME structure holding UTC time. Each read/write property fetches the current
' time, then either returns one field or replaces it and writes the whole structure back, so each
' setter is a separate clock change. SetDateTime instead fills a fresh structure from a DateTime,
' optionally shifting local time to UTC first, and reports the outcome as a Boolean.
Imports System.Runtime.InteropServices

''' <summary>
''' Class TimeTool is a class usefull for changing the time on a Windows CE, or Windows Mobile 
''' </summary>
Public Class TimeTool

#Region "Structure SYSTEMTIME"
    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in the order the native SYSTEMTIME expects,
    ''' so reordering them would misplace every value passed to or from the native calls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure
#End Region

#Region "Interop Items"
    ''' <summary>
    ''' ByRef passes the structure by address, so GetSystemTime writes the current UTC time straight
    ''' into the caller's variable.
    ''' </summary>
    <DllImport("coredll.dll")>
    Private Shared Sub GetSystemTime(ByRef lpSystemTime As SYSTEMTIME)
    End Sub

    <DllImport("coredll.dll")>
    Private Shared Function SetSystemTime(ByRef lpSystemTime As SYSTEMTIME) As UInteger
    End Function
#End Region

#Region "Properties - Read/Write"
    ''' <summary>
    ''' The getter converts the field to Int16, which is then returned as a string such as "9". The
    ''' setter parses its string with Convert.ToUInt16, so non-numeric text or a negative number
    ''' throws before the clock is touched. Every other field, including milliseconds, keeps the
    ''' value just read.
    ''' </summary>
    Public Shared Property SystemTime_Hour As String
        Get
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            Return Convert.ToInt16(NowTime.wHour)
        End Get
        Set(value As String)
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            NowTime.wHour = Convert.ToUInt16(value)
            SetSystemTime(NowTime)
        End Set
    End Property

    Public Shared Property SystemTime_Minute As String
        Get
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            Return Convert.ToInt16(NowTime.wMinute)
        End Get
        Set(value As String)
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            NowTime.wMinute = Convert.ToUInt16(value)
            SetSystemTime(NowTime)
        End Set
    End Property

    Public Shared Property SystemTime_Second As String
        Get
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            Return Convert.ToInt16(NowTime.wSecond)
        End Get
        Set(value As String)
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            NowTime.wSecond = Convert.ToUInt16(value)
            SetSystemTime(NowTime)
        End Set
    End Property

    'Date Section
    Public Shared Property SystemDate_Day As String
        Get
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            Return Convert.ToInt16(NowTime.wDay)
        End Get
        Set(value As String)
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            NowTime.wDay = Convert.ToUInt16(value)
            SetSystemTime(NowTime)
        End Set
    End Property

    ''' <summary>
    ''' Setting day and month through separate properties makes two clock writes, and each write is
    ''' paired with whatever the other field holds at that moment.
    ''' </summary>
    Public Shared Property SystemDate_Month As String
        Get
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            Return Convert.ToInt16(NowTime.wMonth)
        End Get
        Set(value As String)
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            NowTime.wMonth = Convert.ToUInt16(value)
            SetSystemTime(NowTime)
        End Set
    End Property

    Public Shared Property SystemDate_Year As String
        Get
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            Return Convert.ToInt16(NowTime.wYear)
        End Get
        Set(value As String)
            Dim NowTime As New SYSTEMTIME
            GetSystemTime(NowTime)
            NowTime.wYear = Convert.ToUInt16(value)
            SetSystemTime(NowTime)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' SetDateTime will change the system time to your selected time, this assumes that you are working with UTC date & times
    ''' </summary>
    ''' <param name="Value">We want to change the Date Time to Value, while also taking into account the servers timezone offset</param>
    ''' <param name="IgnoreTimeZone">To use the specified value for the time, set to True, to apply timezone Offset set to false</param>
    Public Shared Function SetDateTime(Value As System.DateTime, Optional IgnoreTimeZone As Boolean = False) As Boolean
        Dim ConversionTime As DateTime
        Try
            If Not IgnoreTimeZone Then
                ' Subtracting the offset turns local time into UTC. With an offset of +2 hours,
                ' 14:00 becomes 12:00, and with -5 hours it becomes 19:00. The offset is looked up
                ' for Value itself, so daylight saving at that moment applies.
                ConversionTime = Value.AddHours(-System.TimeZone.CurrentTimeZone.GetUtcOffset(Value).TotalHours)
            Else
                ConversionTime = Value
            End If
            ' A new structure starts with every field at zero, so milliseconds and day of week are
            ' sent as zero.
            Dim TimeSet = New SYSTEMTIME
            TimeSet.wYear = Convert.ToUInt16(ConversionTime.Year)
            TimeSet.wMonth = Convert.ToUInt16(ConversionTime.Month)
            TimeSet.wDay = Convert.ToUInt16(ConversionTime.Day)
            TimeSet.wHour = Convert.ToUInt16(ConversionTime.Hour)
            TimeSet.wMinute = Convert.ToUInt16(ConversionTime.Minute)
            TimeSet.wSecond = Convert.ToUInt16(ConversionTime.Second)
            SetSystemTime(TimeSet)
            ' True is returned once SetSystemTime has been called, and its UInteger result is not
            ' read. False comes only from an exception, such as AddHours pushing the value outside
            ' the DateTime range.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
