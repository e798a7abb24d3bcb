// Stand-in for the Windows service control manager, which can't be had here. It installs a service
// from the RunInstaller of its exe, runs it as the SCM does, and passes it control requests:
//   install <exe>
//   start <name>                    runs the service until it is stopped
//   stop|pause|continue|shutdown|status|<128-255> <name>
// The name may be the service name or its display name. SCM_DIR names the folder of the records.
using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceProcess;

namespace ServiceControlManager
{
    static class Program
    {
        static void Main(string[] args)
        {
            if (args[0] == "install")
            {
                var exe = Path.GetFullPath(args[1]);
                Directory.CreateDirectory(ServiceController.Folder);
                foreach (var type in Assembly.LoadFrom(exe).GetTypes().Where(t => t.GetCustomAttribute<RunInstallerAttribute>()?.RunInstaller == true))
                    foreach (Installer installer in ((Installer)Activator.CreateInstance(type)).Installers)
                    {
                        var name = installer.GetType().GetProperty("ServiceName")?.GetValue(installer);
                        if (name == null) continue;
                        var displayName = installer.GetType().GetProperty("DisplayName").GetValue(installer);
                        File.WriteAllLines(Path.Combine(ServiceController.Folder, name + ".service"), new[] { (string)name, (string)displayName, exe });
                        Console.WriteLine("Installed {0} ({1})", name, displayName);
                    }
                return;
            }
            var service = new ServiceController(args[1], ".");
            if (args[0] != "start")
            {
                Console.WriteLine(service.Send(args[0]));
                return;
            }
            // The exe's own Main runs in a domain of its own, with the exe as its entry assembly, and
            // hands its services to ServiceBase.Run, which passes them to the host.
            var setup = new AppDomainSetup { ApplicationBase = Path.GetDirectoryName(service.Record[2]), ConfigurationFile = service.Record[2] + ".config" };
            var domain = AppDomain.CreateDomain(service.ServiceName, null, setup);
            var host = (Host)domain.CreateInstanceFromAndUnwrap(typeof(Host).Assembly.Location, typeof(Host).FullName);
            host.Run(service.ServiceName, service.Record[2], service.PortFile);
        }
    }

    class Host : MarshalByRefObject
    {
        string serviceName, portFile;

        public void Run(string serviceName, string exe, string portFile)
        {
            this.serviceName = serviceName;
            this.portFile = portFile;
            var serviceProcess = Assembly.Load(Assembly.LoadFrom(exe).GetReferencedAssemblies().First(a => a.Name == "System.ServiceProcess"));
            var hook = serviceProcess.GetType("System.ServiceProcess.ServiceBase").GetField("RunService", BindingFlags.Static | BindingFlags.NonPublic);
            hook.SetValue(null, Delegate.CreateDelegate(hook.FieldType, this, GetType().GetMethod(nameof(Serve), BindingFlags.Instance | BindingFlags.NonPublic)));
            AppDomain.CurrentDomain.ExecuteAssembly(exe);
        }

        // Starts the service, then answers control requests on loopback until it is stopped.
        void Serve(Component[] services)
        {
            var service = services.First(s => (string)s.GetType().GetProperty("ServiceName").GetValue(s) == serviceName);
            Call(service, "OnStart", new object[] { new string[0] });
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            File.WriteAllText(portFile, ((IPEndPoint)listener.LocalEndpoint).Port.ToString());
            var status = ServiceControllerStatus.Running;
            while (status != ServiceControllerStatus.Stopped)
                using (var client = listener.AcceptTcpClient())
                using (var reader = new StreamReader(client.GetStream()))
                using (var writer = new StreamWriter(client.GetStream()))
                {
                    var request = reader.ReadLine();
                    switch (request)
                    {
                        case "stop": Call(service, "OnStop"); status = ServiceControllerStatus.Stopped; break;
                        case "shutdown": Call(service, "OnShutdown"); status = ServiceControllerStatus.Stopped; break;
                        case "pause": Call(service, "OnPause"); status = ServiceControllerStatus.Paused; break;
                        case "continue": Call(service, "OnContinue"); status = ServiceControllerStatus.Running; break;
                        default:
                            if (int.TryParse(request, out int command) && command >= 128 && command <= 255)
                                Call(service, "OnCustomCommand", command);
                            break;
                    }
                    writer.WriteLine(status);
                }
            listener.Stop();
            File.Delete(portFile);
        }

        static void Call(Component service, string method, params object[] args) =>
            service.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);
    }
}
