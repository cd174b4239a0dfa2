// Stand-in for Gibraltar.Agent's configuration classes (Gibraltar.Agent): the settings a program sets in
// Log.Initializing. They are kept as set; with no service here, the server and packager settings change nothing.
using System;

namespace Gibraltar.Agent
{
    public class LogInitializingEventArgs : EventArgs
    {
        public LogInitializingEventArgs(AgentConfiguration configuration) { Configuration = configuration; }
        public AgentConfiguration Configuration { get; private set; }
        public bool Cancel { get; set; }
    }

    public class AgentConfiguration
    {
        public PackagerConfiguration Packager { get; } = new PackagerConfiguration();
        public ServerConfiguration Server { get; } = new ServerConfiguration();
        public ListenerConfiguration Listener { get; } = new ListenerConfiguration();
        public PublisherConfiguration Publisher { get; } = new PublisherConfiguration();
    }

    public class PackagerConfiguration
    {
        public bool AllowEmail { get; set; }
        public bool AllowFile { get; set; } = true;
    }

    public class ServerConfiguration
    {
        public bool AutoSendSessions { get; set; }
        public bool SendAllApplications { get; set; }
        public bool UseGibraltarService { get; set; }
        public string CustomerName { get; set; }
        public string Server { get; set; }
    }

    public class ListenerConfiguration
    {
        public bool EnableAssemblyEvents { get; set; } = true;
        public bool EnableConsole { get; set; } = true;
        public bool EnableDiskPerformance { get; set; } = true;
        public bool EnableMemoryPerformance { get; set; } = true;
        public bool EnableNetworkPerformance { get; set; } = true;
        public bool EnablePowerEvents { get; set; } = true;
        public bool EnableProcessPerformance { get; set; } = true;
        public bool EnableSystemPerformance { get; set; } = true;
        public bool EnableUserEvents { get; set; } = true;
    }

    public class PublisherConfiguration
    {
        public string EnvironmentName { get; set; }
        public string PromotionLevelName { get; set; }
        public string ProductName { get; set; }
        public string ApplicationName { get; set; }
    }
}
