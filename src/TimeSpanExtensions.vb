Imports System.Runtime.CompilerServices

''' <summary>
''' Extension class providing helper methods for dealing with timespans.
''' </summary>
''' <remarks></remarks>
Public Module TimeSpanExtensions

    ''' <summary>
    ''' Extends the Timespan class to allow friendly strings to be constructed
    ''' representing the timespan.
    ''' </summary>
    ''' <param name="Span"></param>
    ''' <param name="Precision"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()> _
    Public Function ToFriendlyString(Span As TimeSpan, _
                                     Optional Precision As Integer = 1)

        ' The doubled braces escape to a literal placeholder, so Precision 1 gives "{0:f1}". For
        ' example, 90 minutes becomes TotalHours 1.5, which prints "1.5h".
        Dim FormatString As String = String.Format("{{0:f{0}}}", Precision)
        Dim LastFormatString As String
        Dim TimeBoundary As Double
        ' Negative spans fail every ">= 1" test and fall through to seconds, so minus two days
        ' prints "-172800.0s".
        If Span.TotalDays >= 1 Then
            LastFormatString = "d"
            TimeBoundary = Span.TotalDays
        ElseIf Span.TotalHours >= 1 Then
            LastFormatString = "h"
            TimeBoundary = Span.TotalHours
        ElseIf Span.TotalMinutes >= 1 Then
            LastFormatString = "m"
            TimeBoundary = Span.TotalMinutes
        Else
            LastFormatString = "s"
            TimeBoundary = Span.TotalSeconds
        End If

        Return String.Format(FormatString & LastFormatString, TimeBoundary)

    End Function

End Module
