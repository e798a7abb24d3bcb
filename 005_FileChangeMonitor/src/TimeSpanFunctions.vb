Option Strict On
Option Explicit On 

Imports System.Xml.XPath.XPathDocument
Imports System.Xml.XPath.XPathExpression
Imports System.Text.RegularExpressions

''' <summary>
''' Interval helpers used by the CheckInterval and SummaryInterval properties, so both settings
''' follow the same "nnnn[SMHD]" rules.
''' </summary>
Module TimeSpanFunctions

    '---------------------------------------------------------------------------
    '   NAME:   GetTimeSpan
    '
    '   PURPOSE:    Converts a string space time interval to a TimeSpan object
    '               time interval.
    '
    '               Examples:   "10S" = 10 Seconds
    '                           "1H"  = 1 Hour
    '                           "5D"  = 5 days
    '---------------------------------------------------------------------------
    Friend Function GetTimeSpan(ByVal StringInterval As String) As TimeSpan

        Dim intPart As Integer
        Dim timeIntervalPart As String


        ' Validating first keeps CInt away from text that is not a number. Anything else,
        ' including the empty string stored for a bad setting, gives a zero TimeSpan.
        If IsValidInterval(StringInterval) Then
            ' Example: "90M" gives intPart 90 and unit "M", so 1:30:00. More digits than an
            ' Integer holds make CInt throw.
            intPart = CInt(StringInterval.Substring(0, StringInterval.Length - 1))
            timeIntervalPart = StringInterval.Substring(StringInterval.Length - 1)
            Select Case timeIntervalPart
                Case "S"
                    GetTimeSpan = New TimeSpan(0, 0, intPart)
                Case "M"
                    GetTimeSpan = New TimeSpan(0, intPart, 0)
                Case "H"
                    GetTimeSpan = New TimeSpan(intPart, 0, 0)
                Case "D"
                    GetTimeSpan = New TimeSpan(intPart, 0, 0, 0)
                Case Else
                    ' Should never get here of course...
            End Select
        Else
            ' default to TimeSpan of 0
            GetTimeSpan = New TimeSpan(0L)
        End If

    End Function

    '-------------------------------------------------------------------------------
    '   Name:   IsValidInterval
    '
    '   Returns:            Boolean
    '
    '   Parametes:  (String) - String to be tested for valid time interval syntax
    '
    '   Purpose:   Tests a string for validity to be used to create a TimeSpan
    '               object.  Must be "nnnn[SMHD]" syntax, where nnnn can be any
    '               integer number.  S - Seconds, M - Minutes, H - Hours, and
    '               D - Days.
    '-------------------------------------------------------------------------------
    Friend Function IsValidInterval(ByVal StringInterval As String) As Boolean

        'Create regular expression pattern:
        '   1st part: Starting from beginning one or more digits 0-9
        '   2nd part: Follow ending with a single character "S", "M", "H" or "D"
        '             preceded by the ending of the previous part of the pattern.
        Dim r As New Regex("^\d+[SMHD]$")

        ' The pattern is anchored at both ends and is case sensitive. "10S" passes, while "10s",
        ' "1.5H", "-5M" and "" fail.
        If r.IsMatch(StringInterval) Then
            Return True
        Else
            Return False
        End If

    End Function


End Module
