' Stand-in for the RecurrenceGenerator library (not served for net48). Its SeriesInfo is this stand-in's
' own plain text, with dates written yyyy-MM-dd HH:mm:
'   "Every N Days|Weeks|Months|Years from <start>[ until <end>]"
'   "Random <date>; <date>; ..."
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace RecurrenceGenerator

    Public Enum RecurrenceType
        NotSet
        Daily
        Weekly
        Monthly
        Yearly
        Random
    End Enum

    Public Class RecurrenceInfo
        Public Property RecurrenceType As RecurrenceType
        Public Property Interval As Integer
        Public Property StartDate As Date
        Public Property EndDate As Date?
        Public Property Dates As New List(Of Date)

        ''' <summary>The occurrence after the one given.</summary>
        Friend Function NextAfter(ByVal occurrence As Date) As Date
            Select Case RecurrenceType
                Case RecurrenceType.Daily : Return occurrence.AddDays(Interval)
                Case RecurrenceType.Weekly : Return occurrence.AddDays(7 * Interval)
                Case RecurrenceType.Monthly : Return occurrence.AddMonths(Interval)
                Case Else : Return occurrence.AddYears(Interval)
            End Select
        End Function
    End Class

    Public Class RecurrenceValues
        Public Property Values As New List(Of Date)

        Public Function GetSeriesInfo() As String
            Return "Random " & String.Join("; ", Values.Select(Function(d) d.ToString(RecurrenceHelper.DateFormat, CultureInfo.InvariantCulture)))
        End Function
    End Class

    Public Class RandomRecurrenceSettings
        Private ReadOnly m_startDate As Date

        Public Sub New(ByVal startDate As Date)
            m_startDate = startDate
        End Sub

        ''' <summary>The given dates (current culture text) from the start date on, in order.</summary>
        Public Function GetValues(ByVal dates As String()) As RecurrenceValues
            Dim values As New RecurrenceValues
            values.Values.AddRange(dates.Select(Function(d) CDate(d)).Where(Function(d) d >= m_startDate).OrderBy(Function(d) d))
            Return values
        End Function
    End Class

    Public Module RecurrenceHelper
        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm"

        Private Function ParseDate(ByVal text As String) As Date
            Return Date.ParseExact(text.Trim(), DateFormat, CultureInfo.InvariantCulture)
        End Function

        Public Function GetFriendlySeriesInfo(ByVal seriesInfo As String) As RecurrenceInfo
            Dim info As New RecurrenceInfo
            If String.IsNullOrWhiteSpace(seriesInfo) Then Return info
            Dim random As Match = Regex.Match(seriesInfo, "^\s*Random\s+(.+)$", RegexOptions.IgnoreCase)
            If random.Success Then
                info.RecurrenceType = RecurrenceType.Random
                info.Dates.AddRange(random.Groups(1).Value.Split(";"c).Where(Function(d) d.Trim() <> "").Select(AddressOf ParseDate).OrderBy(Function(d) d))
                Return info
            End If
            Dim every As Match = Regex.Match(seriesInfo, "^\s*Every\s+(\d+)\s+(Day|Week|Month|Year)s?\s+from\s+(.+?)(?:\s+until\s+(.+))?\s*$", RegexOptions.IgnoreCase)
            If Not every.Success Then Throw New FormatException("SeriesInfo not understood: " & seriesInfo)
            info.Interval = Math.Max(1, CInt(every.Groups(1).Value))
            info.RecurrenceType = CType([Enum].Parse(GetType(RecurrenceType), If(every.Groups(2).Value.ToLower() = "day", "Daily", every.Groups(2).Value & "ly"), True), RecurrenceType)
            info.StartDate = ParseDate(every.Groups(3).Value)
            If every.Groups(4).Success Then info.EndDate = ParseDate(every.Groups(4).Value)
            Return info
        End Function

        Public Function GetRecurrenceValues(ByVal seriesInfo As String) As RecurrenceValues
            Dim values As New RecurrenceValues
            values.Values.AddRange(GetFriendlySeriesInfo(seriesInfo).Dates)
            Return values
        End Function

        ''' <summary>The first date of the series at or after the one given, as text; "" once the series has ended.</summary>
        Public Function GetNextDateIfNotExpired(ByVal fromDate As Date, ByVal seriesInfo As String) As String
            If String.IsNullOrWhiteSpace(seriesInfo) Then Return fromDate.ToString()
            Dim info As RecurrenceInfo = GetFriendlySeriesInfo(seriesInfo)
            Dim occurrence As Date
            If info.RecurrenceType = RecurrenceType.Random Then
                occurrence = info.Dates.FirstOrDefault(Function(d) d >= fromDate)
                If occurrence = Nothing Then Return ""
            Else
                occurrence = info.StartDate
                While occurrence < fromDate
                    occurrence = info.NextAfter(occurrence)
                End While
                If info.EndDate.HasValue AndAlso occurrence > info.EndDate.Value Then Return ""
            End If
            Return occurrence.ToString()
        End Function
    End Module
End Namespace
