Imports System.Diagnostics
Imports System.Xml.Serialization
Imports FileChangeMonitor

''' <summary>
''' FileChangeMonitor installed in a folder of its own and run by the service control manager
''' stand-in, with its event log in that folder too.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    ''' <summary>
    ''' Sets up a throwaway copy of FileChangeMonitor.exe in a fresh temp folder, registers it with
    ''' ServiceControlManager.exe under mono, and lets tests start, stop and command it, rewrite its
    ''' XML settings and read its event log. The constructor has to run first: it sets the
    ''' environment variables that every later mono child inherits, so control-manager state and log
    ''' entries stay inside this folder. Start and Stop pair up through the Host process, and
    ''' WaitFor is the polling helper both classes share. SmtpServer runs a local SMTP sink, and
    ''' tests search its printed output for the mail the service sends.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Public ReadOnly Exe As String = Path.Combine(Folder, "FileChangeMonitor.exe")
    Public ReadOnly InstallOutput As String
    Private ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The mono process started by Start, which keeps running for as long as the service runs; Stop
    ''' waits on it and Dispose checks it.
    ''' </summary>
    Private Host As Process
    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(MonitorHeader))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.Copy(Path.Combine(Bin, "FileChangeMonitor.exe"), Exe)
        ' With UseShellExecute off, each mono child started afterwards inherits these process-wide
        ' variables, so two runs in one process would overwrite each other's folders.
        Environment.SetEnvironmentVariable("SCM_DIR", Path.Combine(Folder, "scm"))
        ' Mono's local event log keeps its entries as files under this folder, which is where
        ' EventLog reads them back.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Folder, "log"))
        InstallOutput = Scm("install", Exe)
    End Sub

    Private Function Mono(args As String) As ProcessStartInfo
        ' The script path is quoted so that spaces in the base directory survive, and stdout is
        ' redirected so that Scm can return what the manager prints.
        Return New ProcessStartInfo("mono", """" & Path.Combine(Bin, "ServiceControlManager.exe") & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
    End Function

    Public Function Scm(request As String, Optional name As String = "ChangeMonitor") As String
        ' The service name is quoted after the request, so Scm("128") runs the manager with 128
        ' "ChangeMonitor".
        Dim p = Process.Start(Mono(request & " """ & name & """"))
        ' Reading to the end before waiting avoids a hang if the child fills the pipe; the trimmed
        ' text is what tests compare, such as "Running".
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    Public Sub Start()
        ' This process hosts the service until it stops, so it is not waited on; status is polled
        ' instead.
        Host = Process.Start(Mono("start ChangeMonitor"))
        WaitFor(Function() Scm("status") = "Running")
    End Sub

    Public Sub [Stop]()
        Scm("stop")
        ' Requires an earlier Start, since Host is Nothing until then.
        Host.WaitForExit()
    End Sub

    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        ' The condition is tested before the deadline, so one that is already true returns at
        ' once; otherwise it is polled every 200 ms for up to 30 s before TimeoutException.
        Dim deadline = Now.AddSeconds(30)
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException()
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ' The settings file beside the exe.
    Public Property Settings As MonitorHeader
        Get
            ' Each Get reads the file anew, so it reflects whatever the service saved last.
            Using s = File.OpenRead(Path.ChangeExtension(Exe, ".xml"))
                Return CType(Serializer.Deserialize(s), MonitorHeader)
            End Using
        End Get
        Set(value As MonitorHeader)
            ' File.Create truncates, so the whole settings file is replaced.
            Using s = File.Create(Path.ChangeExtension(Exe, ".xml"))
                Serializer.Serialize(s, value)
            End Using
        End Set
    End Property

    ' Every entry of the event log, one file each.
    Public Function EventLog() As String
        Dim log = Path.Combine(Folder, "log")
        ' Nothing has been logged yet.
        If Not Directory.Exists(log) Then Return ""
        ' Files are joined in whatever order GetFiles returns, which is why tests search with
        ' Contains.
        Return String.Concat(Directory.GetFiles(log, "*.log", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function

    ' A file, and its entry for the settings: not changed since, checked hourly from an hour on.
    Public Function WatchedFile(name As String) As MonitorFile
        Dim filePath = Path.Combine(Folder, name)
        ' Writing the name gives the file a real last-write time to record.
        File.WriteAllText(filePath, name)
        ' LastFileDate equals the actual write time, so the file reads as unchanged until a caller
        ' backdates it; NextCheck an hour out keeps it unchecked unless moved.
        Return New MonitorFile With {.Path = filePath, .CheckEnabled = True, .CheckInterval = "1H", .AlarmAction = 1,
                                     .NextCheck = Now.AddHours(1), .LastFileDate = File.GetLastWriteTime(filePath)}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a host that is still running gets stopped, so tests that never started or already
        ' stopped dispose without error.
        If Host IsNot Nothing AndAlso Not Host.HasExited Then [Stop]()
    End Sub
End Class

''' <summary>
''' Debian python3's smtpd on 127.0.0.1:25, the SMTP server the settings name; it prints each message.
''' </summary>
Public Class SmtpServer
    Implements IDisposable

    Private ReadOnly Server As Process
    Private ReadOnly Output As New Text.StringBuilder

    Public Sub New()
        ' -u makes output unbuffered so each printed line reaches the handler promptly;
        ' DebuggingServer prints messages instead of delivering them.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-u -m smtpd -n -c DebuggingServer 127.0.0.1:25") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The handler runs on another thread, hence the lock shared by Append and Received.
        AddHandler Server.OutputDataReceived, Sub(sender, e) Append(e.Data)
        Server.BeginOutputReadLine()
        ' Blocks until the port accepts a connection, so no mail is sent before the server
        ' listens.
        ServiceRun.WaitFor(Function()
                               Try
                                   Using client As New Net.Sockets.TcpClient("127.0.0.1", 25)
                                       Return True
                                   End Using
                               Catch ex As Net.Sockets.SocketException
                                   Return False
                               End Try
                           End Function)
    End Sub

    Private Sub Append(line As String)
        SyncLock Output
            ' e.Data is Nothing at end of stream, and AppendLine then adds an empty line.
            Output.AppendLine(line)
        End SyncLock
    End Sub

    Public Function Received() As String
        SyncLock Output
            Return Output.ToString()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The wait lets the killed process end before another test starts one on the same port.
        Server.Kill()
        Server.WaitForExit()
    End Sub
End Class
