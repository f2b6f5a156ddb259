Imports System.Globalization

''' <summary>
''' A Windows time zone: its classic registry index and names, with offsets and the daylight rule
''' taken from this machine's tz database. As with the registry's zone data, the daylight rule in
''' force now is applied to every year.
''' </summary>
Public Class Win32TimeZone
    Inherits TimeZone

    Public Index As Integer
    Public DisplayName As String
    Public StandardAbbreviation As String
    Public DaylightAbbreviation As String
    Public StandardOffset As TimeSpan
    Public DaylightOffset As TimeSpan
    Public standardAlways As Boolean
    Public daylightTimeChangeStart As ChangeTime
    Public daylightTimeChangeEnd As ChangeTime
    Private stdName As String

    ''' <summary>
    ''' name is the Windows standard name, places the text shown after the offset, tzid the tz
    ''' database zone.
    ''' </summary>
    Public Sub New(ByVal index As Integer, ByVal name As String, ByVal places As String, ByVal tzid As String)
        Dim tzi As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(tzid)
        Me.Index = index
        stdName = name
        StandardAbbreviation = tzi.StandardName
        DaylightAbbreviation = tzi.DaylightName
        StandardOffset = tzi.BaseUtcOffset
        DaylightOffset = StandardOffset
        DisplayName = "(GMT" & If(StandardOffset.Ticks = 0, "", If(StandardOffset.Ticks < 0, "-", "+") & StandardOffset.ToString("hh\:mm")) & ") " & places
        ' The rule of this year's daylight period, or of the next one when this year's is over.
        For Each r As TimeZoneInfo.AdjustmentRule In tzi.GetAdjustmentRules()
            If r.DaylightDelta.Ticks <> 0 AndAlso r.DateEnd >= Today AndAlso r.DateStart <= Today.AddYears(1) Then
                DaylightOffset = StandardOffset + r.DaylightDelta
                daylightTimeChangeStart = New ChangeTime(r.DaylightTransitionStart, r.DateStart.Year)
                daylightTimeChangeEnd = New ChangeTime(r.DaylightTransitionEnd, r.DateEnd.Year)
                Exit For
            End If
        Next
        standardAlways = daylightTimeChangeStart Is Nothing
    End Sub

    Public Overrides ReadOnly Property StandardName As String
        Get
            Return stdName
        End Get
    End Property

    Public Overrides ReadOnly Property DaylightName As String
        Get
            Return stdName.Replace("Standard", "Daylight")
        End Get
    End Property

    ''' <summary>
    ''' Start is the change to daylight time in standard clock time, End the change back in
    ''' daylight clock time. Nothing when the zone keeps standard time.
    ''' </summary>
    Public Overrides Function GetDaylightChanges(ByVal year As Integer) As DaylightTime
        If standardAlways Then Return Nothing
        Return New DaylightTime(daylightTimeChangeStart.DateIn(year), daylightTimeChangeEnd.DateIn(year), DaylightOffset - StandardOffset)
    End Function

    ''' <summary>Whether a local time of this zone falls in daylight time.</summary>
    Public Overrides Function IsDaylightSavingTime(ByVal time As Date) As Boolean
        If standardAlways Then Return False
        Dim dlt As DaylightTime = GetDaylightChanges(time.Year)
        Return InPeriod(time, dlt.Start, dlt.End)
    End Function

    Public Overrides Function GetUtcOffset(ByVal time As Date) As TimeSpan
        Return If(IsDaylightSavingTime(time), DaylightOffset, StandardOffset)
    End Function

    ''' <summary>The local time of this zone at a UTC time.</summary>
    Public Overrides Function ToLocalTime(ByVal time As Date) As Date
        If standardAlways Then Return time + StandardOffset
        Dim dlt As DaylightTime = GetDaylightChanges(time.Year)
        Return time + If(InPeriod(time, dlt.Start - StandardOffset, dlt.End - DaylightOffset), DaylightOffset, StandardOffset)
    End Function

    Public Overloads Function ToUniversalTime(ByVal time As Date, ByVal isDaylight As Boolean) As Date
        Return time - If(isDaylight, DaylightOffset, StandardOffset)
    End Function

    Public Function GetNameLocalTime(ByVal time As Date) As String
        Return If(IsDaylightSavingTime(time), DaylightName, StandardName)
    End Function

    ' A daylight period that starts late in the year runs on into the next (southern hemisphere).
    Private Shared Function InPeriod(ByVal time As Date, ByVal start As Date, ByVal [end] As Date) As Boolean
        If start < [end] Then Return time >= start And time < [end]
        Return time >= start Or time < [end]
    End Function

    ''' <summary>
    ''' A daylight change as Windows keeps it: the dayOfWeekIndex-th dayOfWeek (0 = Sunday) of
    ''' month, 5 meaning the last, at timeOfDay.
    ''' </summary>
    Public Class ChangeTime
        Public month As Integer
        Public dayOfWeek As Integer
        Public dayOfWeekIndex As Integer
        Public timeOfDay As TimeSpan

        ''' <summary>A fixed-date transition (as Mono reads the tz database) is taken as the weekday rule of that date in year.</summary>
        Public Sub New(ByVal t As TimeZoneInfo.TransitionTime, ByVal year As Integer)
            month = t.Month
            ' Mono gives the end of daylight time as the tick before the change.
            timeOfDay = TimeSpan.FromMinutes(Math.Round(t.TimeOfDay.TimeOfDay.TotalMinutes))
            If t.IsFixedDateRule Then
                dayOfWeek = New Date(year, month, t.Day).DayOfWeek
                dayOfWeekIndex = If(t.Day + 7 > Date.DaysInMonth(year, month), 5, (t.Day + 6) \ 7)
            Else
                dayOfWeek = t.DayOfWeek
                dayOfWeekIndex = t.Week
            End If
        End Sub

        Public Function DateIn(ByVal year As Integer) As Date
            Dim d As New Date(year, month, 1)
            d = d.AddDays((dayOfWeek - d.DayOfWeek + 7) Mod 7 + (dayOfWeekIndex - 1) * 7)
            If d.Month <> month Then d = d.AddDays(-7)
            Return d + timeOfDay
        End Function
    End Class

End Class
