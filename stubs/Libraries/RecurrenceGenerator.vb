' Stand-in for the RecurrenceGenerator library, which no registry here serves: only the members that
' RecurringEmail calls. A series is one line of text: "Daily|start|every|end" (likewise Weekly,
' Monthly and Yearly; start and end as yyyy-MM-dd HH:mm, end empty for none, every a whole number of
' those units) or "Random|date|date|...".
Imports System.Globalization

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

        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm"

        Public Property RecurrenceType() As RecurrenceType
        Friend StartDate As Date
        Friend Every As Integer
        Friend EndDate As Date?
        Friend Dates As New List(Of Date)

        Friend Shared Function Parse(ByVal seriesInfo As String) As RecurrenceInfo
            Dim info As New RecurrenceInfo
            If String.IsNullOrEmpty(seriesInfo) Then Return info
            Dim parts() As String = seriesInfo.Split("|"c)
            info.RecurrenceType = CType([Enum].Parse(GetType(RecurrenceType), parts(0)), RecurrenceType)
            If info.RecurrenceType = RecurrenceType.Random Then
                For i As Integer = 1 To parts.Length - 1
                    info.Dates.Add(Date.ParseExact(parts(i), DateFormat, CultureInfo.InvariantCulture))
                Next
                info.Dates.Sort()
            Else
                info.StartDate = Date.ParseExact(parts(1), DateFormat, CultureInfo.InvariantCulture)
                info.Every = Integer.Parse(parts(2), CultureInfo.InvariantCulture)
                If info.Every < 1 Then Throw New FormatException("A series repeats every 1 or more units: " & seriesInfo)
                If parts(3) <> "" Then info.EndDate = Date.ParseExact(parts(3), DateFormat, CultureInfo.InvariantCulture)
            End If
            Return info
        End Function

        ''' <summary>
        ''' The occurrence with the given zero-based number, or Nothing past the series' end.
        ''' </summary>
        Friend Function Occurrence(ByVal number As Integer) As Date?
            Dim result As Date
            Select Case RecurrenceType
                Case RecurrenceType.Random
                    If number >= Dates.Count Then Return Nothing
                    Return Dates(number)
                Case RecurrenceType.Daily
                    result = StartDate.AddDays(number * Every)
                Case RecurrenceType.Weekly
                    result = StartDate.AddDays(7 * number * Every)
                Case RecurrenceType.Monthly
                    result = StartDate.AddMonths(number * Every)
                Case RecurrenceType.Yearly
                    result = StartDate.AddYears(number * Every)
                Case Else
                    Return Nothing
            End Select
            If EndDate.HasValue AndAlso result > EndDate.Value Then Return Nothing
            Return result
        End Function

    End Class

    Public Class RecurrenceValues

        Private m_seriesInfo As String
        Private m_values As List(Of Date)

        Friend Sub New(ByVal seriesInfo As String, ByVal values As List(Of Date))
            m_seriesInfo = seriesInfo
            m_values = values
        End Sub

        Public ReadOnly Property Values() As List(Of Date)
            Get
                Return m_values
            End Get
        End Property

        Public Function GetSeriesInfo() As String
            Return m_seriesInfo
        End Function

    End Class

    Public NotInheritable Class RecurrenceHelper

        ''' <summary>
        ''' The first occurrence strictly after the given date, as Date.ToString() gives it, or ""
        ''' when the series has ended or is empty.
        ''' </summary>
        Public Shared Function GetNextDateIfNotExpired(ByVal afterDate As Date, ByVal seriesInfo As String) As String
            Dim info As RecurrenceInfo = RecurrenceInfo.Parse(seriesInfo)
            Dim number As Integer = 0
            Dim occurrence As Date? = info.Occurrence(number)
            Do While occurrence.HasValue AndAlso occurrence.Value <= afterDate
                number += 1
                occurrence = info.Occurrence(number)
            Loop
            If occurrence.HasValue Then Return occurrence.Value.ToString()
            Return ""
        End Function

        Public Shared Function GetFriendlySeriesInfo(ByVal seriesInfo As String) As RecurrenceInfo
            Return RecurrenceInfo.Parse(seriesInfo)
        End Function

        ''' <summary>
        ''' Every occurrence of a series that ends; an open-ended one has no list of values.
        ''' </summary>
        Public Shared Function GetRecurrenceValues(ByVal seriesInfo As String) As RecurrenceValues
            Dim info As RecurrenceInfo = RecurrenceInfo.Parse(seriesInfo)
            If info.RecurrenceType <> RecurrenceType.Random AndAlso Not info.EndDate.HasValue Then Throw New InvalidOperationException("An open-ended series has no list of values: " & seriesInfo)
            Dim values As New List(Of Date)
            Dim occurrence As Date? = info.Occurrence(0)
            Do While occurrence.HasValue
                values.Add(occurrence.Value)
                occurrence = info.Occurrence(values.Count)
            Loop
            Return New RecurrenceValues(seriesInfo, values)
        End Function

    End Class

    ''' <summary>
    ''' Builds a Random series that starts at the given date.
    ''' </summary>
    Public Class RandomRecurrenceSettings

        Private m_startDate As Date

        Public Sub New(ByVal startDate As Date)
            m_startDate = startDate
        End Sub

        ''' <summary>
        ''' The series of the given dates (as the current culture writes them) from the start date on.
        ''' </summary>
        Public Function GetValues(ByVal dates() As String) As RecurrenceValues
            Dim values As New List(Of Date)
            For Each dateText As String In dates
                If CDate(dateText) >= m_startDate Then values.Add(CDate(dateText))
            Next
            values.Sort()
            Dim seriesInfo As String = "Random"
            For Each value As Date In values
                seriesInfo &= "|" & value.ToString(RecurrenceInfo.DateFormat, CultureInfo.InvariantCulture)
            Next
            Return New RecurrenceValues(seriesInfo, values)
        End Function

    End Class

End Namespace
