''' <summary>
''' A time zone as sollebex reads it for the device's RTC configuration (Build_TimezoneInfoWriteData): its standard
''' offset and, for a year, when daylight saving time starts (in local standard time) and ends (in local daylight
''' time), as Globalization.DaylightTime gives them. Wraps System.TimeZoneInfo.
''' </summary>
Public Class TimeZoneInfo
    Private ReadOnly Zone As System.TimeZoneInfo

    Private Sub New(ByVal Zone As System.TimeZoneInfo)
        Me.Zone = Zone
    End Sub

    Public Shared ReadOnly Property CurrentTimeZone() As TimeZoneInfo
        Get
            Return New TimeZoneInfo(System.TimeZoneInfo.Local)
        End Get
    End Property

    ''' <summary>
    ''' The zones of the system, with UTC among them also where the system does not list it (Mono on Linux).
    ''' </summary>
    Public Shared Function GetTimeZones() As TimeZoneInfo()
        Dim zones As New ArrayList
        For Each zone As System.TimeZoneInfo In System.TimeZoneInfo.GetSystemTimeZones()
            zones.Add(New TimeZoneInfo(zone))
        Next
        If Not System.TimeZoneInfo.GetSystemTimeZones().Contains(System.TimeZoneInfo.Utc) Then zones.Add(New TimeZoneInfo(System.TimeZoneInfo.Utc))
        Return CType(zones.ToArray(GetType(TimeZoneInfo)), TimeZoneInfo())
    End Function

    Public ReadOnly Property Id() As String
        Get
            Return Zone.Id
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return Zone.DisplayName
        End Get
    End Property

    Public ReadOnly Property CurrentTime() As Date
        Get
            Return System.TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, Zone)
        End Get
    End Property

    Public ReadOnly Property StandardUtcOffset() As TimeSpan
        Get
            Return Zone.BaseUtcOffset
        End Get
    End Property

    ''' <summary>
    ''' From the zone's rule with daylight saving time for that year. A zone without one gives Date.MinValue for
    ''' start and end and a delta of zero.
    ''' </summary>
    Public Function GetDaylightChanges(ByVal year As Integer) As Globalization.DaylightTime
        For Each rule As System.TimeZoneInfo.AdjustmentRule In Zone.GetAdjustmentRules()
            If rule.DaylightDelta <> TimeSpan.Zero AndAlso rule.DateStart.Year <= year AndAlso rule.DateEnd.Year >= year Then
                Return New Globalization.DaylightTime(TransitionDate(rule.DaylightTransitionStart, year), TransitionDate(rule.DaylightTransitionEnd, year), rule.DaylightDelta)
            End If
        Next
        Return New Globalization.DaylightTime(Date.MinValue, Date.MinValue, TimeSpan.Zero)
    End Function

    ''' <summary>
    ''' A fixed day of the month, or the given weekday of week 1 to 4 of the month, where week 5 is its last.
    ''' </summary>
    Private Shared Function TransitionDate(ByVal t As System.TimeZoneInfo.TransitionTime, ByVal year As Integer) As Date
        Dim day As Integer = t.Day
        If Not t.IsFixedDateRule Then
            day = (t.DayOfWeek - New Date(year, t.Month, 1).DayOfWeek + 7) Mod 7 + 1 + 7 * (t.Week - 1)
            If day > Date.DaysInMonth(year, t.Month) Then day -= 7
        End If
        Return New Date(year, t.Month, day).Add(t.TimeOfDay.TimeOfDay)
    End Function
End Class
