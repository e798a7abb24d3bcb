Option Strict On
Option Explicit On 

Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Root object of the settings XML file that the service reads and writes.
''' </summary>
<Serializable()> _
Public Class MonitorHeader

    ''' <summary>
    ''' Converted to milliseconds for the timer. At 0 or less the timer is never started, so checks
    ''' run only at start, on continue or on command.
    ''' </summary>
    Public MonitorIntervalSecs As Integer               ' Time in seconds to check for files,
    '  and run summary.  ( 0 = disabled )

    Private m_sSummaryInterval As String                ' Interval to run summary in time units

    Public NextSummary As Date
    Public SummaryEnabled As Boolean
    Public SummaryAction As Integer
    Public EmailToList As String
    Public EmailFrom As String
    Public SMTPServer As String
    Public Files() As MonitorFile

    ' Access to file count that is excluded from xml file
    <XmlIgnore()> Public ReadOnly Property FileCount() As Integer
        Get
            ' Nothing gives 0, so a settings file with no files is not an error.
            If Not IsNothing(Files) Then
                Return Files.GetUpperBound(0) + 1
            Else
                Return 0
            End If
        End Get
    End Property

    '---------------------------------------------------------------------------
    '   SummaryInterval Property - String form of the summary interval
    '                              ("nnnn[SMHD]"), set to empty when the value
    '                              is not valid.
    '---------------------------------------------------------------------------
    Public Property SummaryInterval() As String
        Get
            Return m_sSummaryInterval
        End Get
        Set(ByVal Value As String)
            ' A bad value is stored as empty, and the zero interval then runs the summary on every
            ' timer pass.
            If IsValidInterval(Value) Then
                m_sSummaryInterval = Value
            Else
                m_sSummaryInterval = String.Empty
            End If
        End Set
    End Property

    '---------------------------------------------------------------------------
    '   SummaryIntervalTimeSpan - Function to return a TimeSpan object from the
    '                           string form stored.
    '---------------------------------------------------------------------------
    Public Function SummaryIntervalTimeSpan() As TimeSpan
        Return GetTimeSpan(m_sSummaryInterval)
    End Function

End Class
