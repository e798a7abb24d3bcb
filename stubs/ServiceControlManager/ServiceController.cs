// Stand-in for System.ServiceProcess.ServiceController, whose Mono version throws
// NotImplementedException on Linux: the members that 004 calls, reaching the services that this
// service control manager stand-in installed and runs.
using System.IO;
using System.Linq;
using System.Net.Sockets;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, Running = 4, Paused = 7 }

    public class ServiceController
    {
        // Where "install" records each service: its name, display name and exe, one a line.
        internal static string Folder => Environment.GetEnvironmentVariable("SCM_DIR") ?? Path.Combine(Path.GetTempPath(), "scm");

        internal readonly string[] Record;
        ServiceControllerStatus? status;

        // The name may be the service name or its display name, as on Windows.
        public ServiceController(string name, string machineName)
        {
            Record = Directory.GetFiles(Folder, "*.service").Select(File.ReadAllLines)
                .FirstOrDefault(r => r.Take(2).Contains(name, StringComparer.OrdinalIgnoreCase))
                ?? throw new InvalidOperationException("Service " + name + " was not found on computer '" + machineName + "'.");
        }

        public string ServiceName => Record[0];

        public string DisplayName => Record[1];

        internal string PortFile => Path.Combine(Folder, ServiceName + ".port");

        // Read once and kept until Refresh, as on Windows.
        public ServiceControllerStatus Status =>
            (status ?? (status = (ServiceControllerStatus)Enum.Parse(typeof(ServiceControllerStatus), Send("status")))).Value;

        public void Refresh() => status = null;

        public void ExecuteCommand(int command) => Send(command.ToString());

        // One request line to the host of the running service, which answers with the status it
        // then has; Stopped when no host answers.
        internal string Send(string request)
        {
            try
            {
                using (var client = new TcpClient("127.0.0.1", int.Parse(File.ReadAllText(PortFile))))
                using (var reader = new StreamReader(client.GetStream()))
                using (var writer = new StreamWriter(client.GetStream()))
                {
                    writer.WriteLine(request);
                    writer.Flush();
                    return reader.ReadLine();
                }
            }
            catch (Exception e) when (e is IOException || e is SocketException)
            {
                return "Stopped";
            }
        }
    }
}
