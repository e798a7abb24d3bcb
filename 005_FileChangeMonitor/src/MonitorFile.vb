Option Strict On
Option Explicit On 

''' <summary>
''' The public fields and CheckInterval are stored in the settings XML; CheckIntervalTimeSpan is a
''' method and is not stored.
''' </summary>
<Serializable()> _
Public Class MonitorFile

    Public Path As String                           ' Path to the file
    Public CheckEnabled As Boolean                  ' T/F to enable file checking
    Private m_sCheckInterval As String
    ''' <summary>
    ''' The file is checked on the first timer pass after this time.
    ''' </summary>
    Public NextCheck As Date
    ''' <summary>
    ''' A check passes only when the file's write time is later than this.
    ''' </summary>
    Public LastFileDate As Date
    Public AlarmAction As Integer
    Public SuccessCount As Integer                  ' Count of successful file checks
    Public FailureCount As Integer                  ' Count of failed file checks


    '---------------------------------------------------------------------------
    '   CheckInterval Property - String form of the check interval ("nnnn[SMHD]"),
    '                            set to empty when the value is not valid.
    '---------------------------------------------------------------------------
    Public Property CheckInterval() As String
        Get
            Return m_sCheckInterval
        End Get
        Set(ByVal Value As String)
            ' A bad value is stored as empty, which gives a zero interval, so the file is checked
            ' on every timer pass.
            If IsValidInterval(Value) Then
                m_sCheckInterval = Value
            Else
                m_sCheckInterval = String.Empty
            End If
        End Set
    End Property

    '---------------------------------------------------------------------------
    '   CheckIntervalTimeSpan - Function to return a TimeSpan object from the
    '                           string form stored.
    '---------------------------------------------------------------------------
    Public Function CheckIntervalTimeSpan() As TimeSpan
        Return GetTimeSpan(m_sCheckInterval)
    End Function

End Class
