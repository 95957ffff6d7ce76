using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml;
using SqlServerStandIn;
using Xunit;

// The tests share one stand-in server, one event-log folder and the app settings.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Games.Tests
{
    /// <summary>
    /// The stand-in SQL Server, started once on the port that the test config names, with Mono's
    /// event log pointed at a folder of this run.
    /// </summary>
    public static class StandIn
    {
        static readonly string EventLogFolder = Path.Combine(Path.GetTempPath(), "Games.Tests." + Guid.NewGuid());
        public static readonly Server Server = Start();

        static Server Start()
        {
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + EventLogFolder);
            var server = new Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "users.txt"));
            server.Start(int.Parse(ConfigurationManager.AppSettings["StandInPort"]));
            return server;
        }

        /// <summary>
        /// Runs body in a new application domain whose config is the test config with key set to
        /// value, or without key when value is null, and returns what body returns. Mono reads a
        /// domain's config once, so a changed setting takes a domain of its own.
        /// </summary>
        public static object WithSetting(string key, string value, Func<object> body)
        {
            var config = new XmlDocument();
            config.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            var add = (XmlElement)config.SelectSingleNode("/configuration/appSettings/add[@key='" + key + "']");
            if (value == null) add.ParentNode.RemoveChild(add);
            else add.SetAttribute("value", value);
            string file = Path.Combine(EventLogFolder, key + ".config");
            Directory.CreateDirectory(EventLogFolder);
            config.Save(file);
            AppDomain domain = AppDomain.CreateDomain(key, null, new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = file });
            try
            {
                domain.SetData("body", body);
                // A lambda, not a method of StandIn, so that the new domain starts no second server.
                domain.DoCallBack(() => AppDomain.CurrentDomain.SetData("result", ((Func<object>)AppDomain.CurrentDomain.GetData("body"))()));
                return domain.GetData("result");
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        /// <summary>A connection string for a loopback port where no server listens.</summary>
        public static string StoppedConnection()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return "Data Source=127.0.0.1," + port + ";User ID=sa;Password=sa;Connect Timeout=5";
        }

        /// <summary>The text of each event-log entry that the action writes.</summary>
        public static string[] NewEntries(Action action)
        {
            string log = Path.Combine(EventLogFolder, "Application");
            string[] before = Directory.Exists(log) ? Directory.GetFiles(log) : new string[0];
            action();
            return Directory.Exists(log) ? Directory.GetFiles(log).Except(before).Select(File.ReadAllText).ToArray() : new string[0];
        }
    }
}
