Imports System.ServiceProcess

Imports System.IO
Imports System.Xml
Imports System.Xml.XPath.XPathDocument
Imports System.Xml.XPath.XPathExpression
Imports Microsoft.VisualBasic

Public Class ChangeMonitor
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Elapsed is raised on a thread-pool thread, not on the thread that runs OnStart and the other
    ''' service events.
    ''' </summary>
    Private WithEvents ControlTimer As Timers.Timer
    ''' <summary>
    ''' Set in OnStart from the exe path: "C:\Svc\ChgMon.exe" becomes "C:\Svc\ChgMon.xml".
    ''' </summary>
    Private m_sSettingsPath As String = String.Empty
    Private m_MonitorControl As New MonitorHeader
    Private m_bTraceEnabled As Boolean = False

    ' Alarm Actions (flags)
    Private Enum AlarmActionConstants
        ''' <summary>
        ''' Flags can be combined: 3 runs both actions and 0 runs none.
        ''' </summary>
        AlarmEventLog = &H1
        AlarmEmail = &H2
    End Enum

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ChangeMonitor}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' ChangeMonitor
        ' 
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "ChangeMonitor"

    End Sub

#End Region

    '---------------------------------------------------------------------------
    '   NAME:  ControlTimer_Elapsed - Handler called whenever the time interval
    '                                 is raised.
    '---------------------------------------------------------------------------
    Private Sub ControlTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ControlTimer.Elapsed
        ' The check runs before the summary, so a summary on the same pass includes this pass's
        ' results.
        RunCheck()
        RunSummary()
    End Sub

    '---------------------------------------------------------------------------
    '   Name:   OnStart
    '
    '   Parameters: (String()) args - Arguments specified in service installation
    '                                 string.
    '
    '   Purpose:    Entry point for the service, myst be implemented in every
    '               service.

    '   Example:    None.
    '---------------------------------------------------------------------------
    Protected Overrides Sub OnStart(ByVal args() As String)

        'Save a Settings File Path, for debugging 
        m_sSettingsPath = Path.ChangeExtension(Reflection.Assembly.GetEntryAssembly.Location, ".xml")

        'Call the start function
        StartService()

        'Do the first run to get the initial values
        RunCheck()
        ' StartService reloads the file, so files whose NextCheck passed while stopped are checked
        ' now rather than on the first tick.
        RunSummary()
    End Sub

    ''' <summary>
    ''' Saving here keeps counts, NextCheck and LastFileDate for the next start.
    ''' </summary>
    Protected Overrides Sub OnStop()

        'Stop the count timer
        ControlTimer.Stop()

        SaveSettings()

    End Sub

    ''' <summary>
    ''' Settings are reloaded from the file that OnPause saved, so edits made to it while paused
    ''' take effect.
    ''' </summary>
    Protected Overrides Sub OnContinue()
        StartService()
        'Do the first run to get the initial values
        RunCheck()
        RunSummary()
    End Sub

    Protected Overrides Sub OnPause()
        ControlTimer.Stop()

        'Save current settings, used for debugging
        SaveSettings()

    End Sub

    Protected Overrides Sub OnShutdown()

        ControlTimer.Stop()

        SaveSettings()

    End Sub

    '---------------------------------------------------------------------------
    '   Name:   OnCustomCommand
    '
    '   Parameters (command As Integer)
    '   
    '   Purpose:    Virtual Function called whenever a custom command is issued
    '               to the service by the operating system.
    '               From OS to services, commands can be between 128 and 256.
    '
    '   Example:    None
    '---------------------------------------------------------------------------
    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        Dim i As Integer
        Dim fc As MonitorFile

        ' Codes map as: 128 check now, 129 summary without reset, 130 test e-mail, 131 toggle
        ' trace, 132 reset counts, 133 reload settings. Any other value gets only the log entry
        ' below.
        Select Case command - 128
            Case 0
                RunCheck()
            Case 1
                RunSummaryAction(False)       'Send Summary (Without Counter Reset)
            Case 2
                ' Sent whatever the alarm flags say, to test the SMTP settings.
                SendEmail(Me.ServiceName & "-Check", "Check Email from CustomCommand=2")
            Case 3
                m_bTraceEnabled = Not m_bTraceEnabled        'Toggle Trace Events    
            Case 4
                'Reset Success And Failure Counts
                For i = 0 To m_MonitorControl.FileCount - 1
                    fc = m_MonitorControl.Files(i)
                    fc.FailureCount = 0
                    fc.SuccessCount = 0
                    fc = Nothing
                Next
            Case 5
                'Restart Service
                ControlTimer.Stop()
                ' Reloads from the file, so counts and dates not yet saved are dropped. Unlike
                ' continue, no check runs until the next tick.
                StartService()


        End Select
        EventLog.WriteEntry(Me.ServiceName & " - CustomCommand", "Executed CustomCommand: " & (command - 128).ToString())
    End Sub

    '---------------------------------------------------------------------------
    '   Name:   CheckFileChanged
    '
    '   Parameters: (ByVal FileName as String)
    '               (ByRef LastChangeDate as Date)
    '   Returns:    Boolean
    '
    '   Purpose:    Tests whether FileName has been modified after the 
    '               LastChangeDate date.
    '
    '   Notes:         A side effect of this function is to update the
    '               LastChangeDate field to the most recently modifed value
    '               of the file.  If the file has changed after the original
    '               LastDateChange value, the function returns True.
    '---------------------------------------------------------------------------
    Private Function CheckFileChanged(ByVal FileName As String, ByRef LastChangeDate As Date) As Boolean
        Dim FileDate As Date

        FileDate = System.IO.File.GetLastWriteTime(FileName)
        ' The comparison is strictly later, so an equal write time counts as unchanged.
        If FileDate > LastChangeDate Then
            'Update passed reference variable with most recent change time
            LastChangeDate = FileDate
            Return True
        Else
            Return False
        End If

    End Function

    '---------------------------------------------------------------------------
    '   Name:   InitSettings
    '
    '   Purpose:    Creates a new settings object with default values
    '
    '   Example:    None
    '---------------------------------------------------------------------------
    Private Sub InitSettings()

        ' Create new Monitor Control object
        m_MonitorControl = New MonitorHeader

        ' Initialize Monitor Defaults
        With m_MonitorControl
            ' Defaults are a 15 second timer, a 1 minute summary to the event log, and one file
            ' named like the exe with ".txt", checked every 20 seconds.
            .MonitorIntervalSecs = 15
            .SummaryInterval = "1M"
            .EmailToList = "someone@company.example;someoneelse@company.example"
            .EmailFrom = "ChgMon@company.example"
            .SMTPServer = "127.0.0.1"
            ' SummaryInterval must be set first, because the span comes from it.
            .NextSummary = Now.Add(.SummaryIntervalTimeSpan)
            .SummaryEnabled = True
            .SummaryAction = AlarmActionConstants.AlarmEventLog
            ReDim .Files(0)
        End With ' m_MonitorControl

        Dim fc As New MonitorFile
        With fc
            .CheckEnabled = True
            .CheckInterval = "20S"
            .AlarmAction = AlarmActionConstants.AlarmEventLog
            .Path = Path.ChangeExtension(Reflection.Assembly.GetEntryAssembly.Location, ".txt")
            ' CheckInterval must be set first, because the span comes from it.
            .NextCheck = Now.Add(.CheckIntervalTimeSpan)
            ' Starts from the current write time, so the first check passes only if the file is
            ' written after this.
            .LastFileDate = System.IO.File.GetLastWriteTime(.Path)
            .SuccessCount = 0
            .FailureCount = 0
        End With ' fc

        'Initialize the default items
        m_MonitorControl.Files(0) = fc

    End Sub

    '---------------------------------------------------------------------------
    '   Name:   LoadSettings
    '
    '   Purpose:            Reads the settings for the service from the xml file.
    '               Also serves to construct default settings from source data
    '               if the file is missing.
    '
    '   Example:    None
    '---------------------------------------------------------------------------
    Private Sub LoadSettings()

        m_MonitorControl = New MonitorHeader

        ' Defaults reach disk only when SaveSettings runs on stop, pause or shutdown.
        If File.Exists(m_sSettingsPath) Then
            Dim fs As New FileStream(m_sSettingsPath, FileMode.Open)
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(MonitorHeader))
            ' Setters run during deserialization, so bad intervals become empty. Elements missing
            ' from the file leave zero, False or Nothing, and a missing MonitorIntervalSecs leaves
            ' the timer off.
            Try
                m_MonitorControl = CType(serializer.Deserialize(fs), MonitorHeader)
            Finally
                fs.Close()
            End Try
        Else
            '-- No settings file, just create a series of defaults
            InitSettings()
        End If

    End Sub

    '---------------------------------------------------------------------------
    '   Name:   NextCheckTime
    '
    '   Parameters: (LastCheck - Date, CheckInterval As TimeSpan)
    '
    '   Returns:    Next Check Time as Date
    '
    '   Purpose:    Function to calculate the next check time which is greater
    '               than the current system time.
    '
    '   Example:    None
    '---------------------------------------------------------------------------
    Public Function NextCheckTime(ByVal LastCheck As Date, _
                                  ByVal CheckInterval As TimeSpan) As Date
        Dim NextCheck As Date

        ' Example: last check 10:00:00, interval 20S, now 10:00:35. Since 10:00:20 has passed,
        ' 10:00:55 is returned, and missed checks are not made up.
        NextCheck = LastCheck.Add(CheckInterval)

        ' While on time, each check stays one interval after the previous planned one; a zero
        ' interval returns Now.
        If NextCheck > Now Then
            Return NextCheck
        Else
            Return Now.Add(CheckInterval)
        End If
    End Function

    '---------------------------------------------------------------------------
    '   Name:   RunAlarmAction
    '
    '   Parameters:     (fc - MonitorFile object)
    '
    '   Purpose:   Checks the AlarmAction field of the file change object and
    '               executes the alarms specified by the fields.  AlarmAction
    '               can be either simultaneous EventLog or Email alerts.
    '
    '   Example:    None
    '---------------------------------------------------------------------------
    Private Sub RunAlarmAction(ByVal fc As MonitorFile)
        Dim EventString As String

        EventString = "File not changed: " & System.IO.Path.GetFileName(fc.Path) & vbCrLf
        EventString &= " since: " & fc.LastFileDate.ToString() & vbCrLf
        EventString &= " at Interval: " & fc.CheckInterval
        ' Each flag is tested on its own, so both actions run when both bits are set.
        If (fc.AlarmAction And AlarmActionConstants.AlarmEventLog) _
            <> 0 Then
            EventLog.WriteEntry(Me.ServiceName & " - AlarmAction", EventString)
        End If
        If (fc.AlarmAction And AlarmActionConstants.AlarmEmail) _
            <> 0 Then
            SendEmail(Me.ServiceName, EventString)
        End If
    End Sub

    '--------------------------------------------------------------------------
    '   Name:   RunCheck
    '
    '   Purpose:    Based on the timers, conducts the file check actions
    '
    '   Example:    None
    '--------------------------------------------------------------------------
    Private Sub RunCheck()
        Dim i As Integer
        Dim fc As MonitorFile

        If m_bTraceEnabled Then EventLog.WriteEntry(Me.ServiceName & _
                " - Monitoring", _
                "Checking " & m_MonitorControl.FileCount & " Files.")
        ' Check all file objects specified in a file
        For i = 0 To m_MonitorControl.FileCount - 1
            fc = m_MonitorControl.Files(i)
            ' Only strictly past times are due; a file not yet due is left untouched.
            If fc.NextCheck < Now Then
                If m_bTraceEnabled Then EventLog.WriteEntry(Me.ServiceName & _
                    " - CheckFiles", _
                    "Checking file: " & fc.Path & ".")
                ' Set before the check and for disabled files too, so a disabled file keeps its
                ' schedule but gets no counts.
                fc.NextCheck = NextCheckTime(fc.NextCheck, fc.CheckIntervalTimeSpan)
                If fc.CheckEnabled Then
                    ' On failure LastFileDate is kept, so the alarm's "since" shows the last
                    ' change seen.
                    If Not CheckFileChanged(fc.Path, fc.LastFileDate) Then
                        RunAlarmAction(m_MonitorControl.Files(i))
                        fc.FailureCount += 1
                    Else
                        fc.SuccessCount += 1
                    End If
                End If
            End If

            fc = Nothing          ' Get rid of the file change object

        Next ' i
    End Sub

    Private Sub RunSummary()
        With m_MonitorControl
            If .NextSummary < Now Then
                .NextSummary = NextCheckTime(.NextSummary, .SummaryIntervalTimeSpan)
                If .SummaryEnabled Then RunSummaryAction(True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The scheduled summary passes True, so each report covers one period. Command 129 passes
    ''' False to report without clearing.
    ''' </summary>
    Private Sub RunSummaryAction(ByVal ResetCounts As Boolean)
        Dim i As Integer
        Dim EventString As String = String.Empty
        Dim fc As MonitorFile

        ' Check all file objects specified in a file
        For i = 0 To m_MonitorControl.FileCount - 1
            fc = m_MonitorControl.Files(i)

            ' One line per file, for example "File(1): log.txt, S/F: 12/3"; numbering starts at 1.
            EventString &= "File(" & (i + 1).ToString & "): " & _
                           System.IO.Path.GetFileName(fc.Path) & _
                           ", S/F: " & fc.SuccessCount.ToString & _
                           "/" & fc.FailureCount.ToString & _
                           vbCrLf

            ' Counts are cleared after the line is built, so the report shows the counts before
            ' the reset.
            If ResetCounts Then
                fc.FailureCount = 0
                fc.SuccessCount = 0
            End If

            fc = Nothing          ' Get rid of the file change object

        Next ' i

        If (m_MonitorControl.SummaryAction And AlarmActionConstants.AlarmEventLog) _
            <> 0 Then
            EventLog.WriteEntry(Me.ServiceName & " - Summary", EventString)
        End If
        If (m_MonitorControl.SummaryAction And AlarmActionConstants.AlarmEmail) _
            <> 0 Then
            SendEmail(Me.ServiceName & "-Summary", EventString)
        End If

    End Sub

    '--------------------------------------------------------------------------
    '   Name:   SaveSettings
    '
    '   Purpose:    Serializes the new settings object back to the disk file.
    '
    '   Example:    None
    '--------------------------------------------------------------------------
    Private Sub SaveSettings()
        Dim FSWriter As System.IO.FileStream
        Dim serializer As System.Xml.Serialization.XmlSerializer

        ' FileMode.Create replaces the whole file, and the XML is rewritten from the objects in
        ' memory.
        FSWriter = New System.IO.FileStream(m_sSettingsPath, System.IO.FileMode.Create)

        serializer = New System.Xml.Serialization.XmlSerializer(GetType(MonitorHeader))

        serializer.Serialize(FSWriter, m_MonitorControl)

        FSWriter.Close()

    End Sub

    '--------------------------------------------------------------------------
    '   Name:   SendEmail
    '
    '   Parameters: (Subject - string, MessageText - String)
    '
    '   Purpose:    Sends the message to each address in the email list.
    '
    '   Example:    SendEmail("ChngMon Test", "Check FileName.txt")
    '--------------------------------------------------------------------------
    Private Sub SendEmail(ByVal Subject As String, ByVal MessageText As String)

        Dim sMsgTo As String
        Dim sTokens() As String
        Dim mailMessage As System.Web.Mail.MailMessage

        'Don't do anything unless there is an email to send to.
        sTokens = Split(m_MonitorControl.EmailToList, ";")
        If m_MonitorControl.EmailToList <> "" Then
            ' One message is reused and only To changes, so each address gets a separate send with
            ' the same body.
            mailMessage = New System.Web.Mail.MailMessage
            With mailMessage

                .From = m_MonitorControl.EmailFrom
                .Subject = Subject
                .Body = Now.ToString() & vbCrLf & MessageText
                .Priority = Web.Mail.MailPriority.High
            End With

            ' SmtpServer is shared by all SmtpMail sends in the process.
            System.Web.Mail.SmtpMail.SmtpServer = m_MonitorControl.SMTPServer
            For Each sMsgTo In sTokens
                mailMessage.To = sMsgTo

                ' A failure for one address is logged and the loop moves on to the next address.
                Try

                    System.Web.Mail.SmtpMail.Send(mailMessage)

                    System.Diagnostics.Debug.WriteLine("Successfully sent email to: " & sMsgTo)

                Catch eError As Exception
                    EventLog.WriteEntry(Me.ServiceName & " - Error", "Email error: " & eError.ToString())
                End Try

            Next ' sMsgTo
        End If

    End Sub

    '--------------------------------------------------------------------------
    '   NAME:  StartService
    '
    '   PURPOSE:   Function to start the filewatcher service
    '              this is the function that is called when the
    '              service is acually started by an administrator.
    '--------------------------------------------------------------------------
    Private Sub StartService()
        'Load the settings.
        LoadSettings()

        ControlTimer = New Timers.Timer  'NOTE: Used to have this in the New() sub,
        ' unfortunately the tiemr was waking up before the Start event fired
        ' (Apparently) so the settings needed to actually run were not initialized.

        If m_MonitorControl.MonitorIntervalSecs > 0 Then
            ' Seconds become milliseconds, so 15 gives 15000. Above 2147483 seconds the
            ' multiplication overflows Integer and throws.
            ControlTimer.Interval = m_MonitorControl.MonitorIntervalSecs * 1000
            ControlTimer.AutoReset = True
            ControlTimer.Start()
        End If

    End Sub

End Class
