using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Remoting.Channels.Tcp;
using System.Threading;

namespace ExchangeBackupAgent
{
    /// <summary>
    /// The Exchange Backup Agent: hosts ExchangeBackup.Session at "RemoteExchangeSession" and VssLibrary.Session at
    /// "RemoteVSSSession" as well-known singletons, on the channels the clients read from ExchangeService.ini
    /// (Channel/Port/Host, default ipc 9999; Channel-VSS/Port-VSS/Host-VSS, default tcp 9989 on localhost).
    /// Usage: ExchangeBackupAgent.exe [path of ExchangeService.ini]   (default: beside the program)
    /// </summary>
    public static class Program
    {
        private static readonly Dictionary<string, IChannel> Channels = new Dictionary<string, IChannel>();

        public static int Main(string[] args)
        {
            string ini = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ExchangeService.ini");
            Dictionary<string, string> settings = ReadSettings(ini);
            string exchange = Serve(typeof(ExchangeBackup.Session), "RemoteExchangeSession",
                Setting(settings, "Channel", "ipc"), Setting(settings, "Port", "9999"), Setting(settings, "Host", "localhost"));
            string vss = Serve(typeof(VssLibrary.Session), "RemoteVSSSession",
                Setting(settings, "Channel-VSS", "tcp"), Setting(settings, "Port-VSS", "9989"), Setting(settings, "Host-VSS", "localhost"));
            Console.WriteLine("Exchange Backup Agent running: " + exchange + ", " + vss);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        private static Dictionary<string, string> ReadSettings(string ini)
        {
            var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (File.Exists(ini))
            {
                foreach (string line in File.ReadAllLines(ini))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0)
                        settings[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
                }
            }
            return settings;
        }

        private static string Setting(Dictionary<string, string> settings, string key, string strDefault)
        {
            string value;
            return settings.TryGetValue(key, out value) && value != "" ? value : strDefault;
        }

        /// <summary>Registers the server channel (once per kind and port) and the singleton; returns its URL.</summary>
        private static string Serve(Type type, string uri, string channel, string port, string host)
        {
            channel = channel == "tcp" || channel == "http" ? channel : "ipc";
            string key = channel + ":" + port;
            if (!Channels.ContainsKey(key))
            {
                IDictionary props = new Hashtable();
                props["name"] = "agent-" + key;
                if (channel == "ipc")
                    props["portName"] = port;
                else
                {
                    props["port"] = Convert.ToInt32(port);
                    IPAddress[] addresses = Dns.GetHostAddresses(host);
                    props["bindTo"] = (Array.Find(addresses, a => a.AddressFamily == AddressFamily.InterNetwork) ?? addresses[0]).ToString();
                }
                var formatter = new BinaryServerFormatterSinkProvider();
                IChannel chan = channel == "ipc" ? new IpcServerChannel(props, formatter)
                    : channel == "tcp" ? new TcpServerChannel(props, formatter) : (IChannel)new HttpServerChannel(props, formatter);
                ChannelServices.RegisterChannel(chan, false);
                Channels[key] = chan;
            }
            RemotingConfiguration.RegisterWellKnownServiceType(type, uri, WellKnownObjectMode.Singleton);
            return channel == "ipc" ? "ipc://" + port + "/" + uri : channel + "://" + host + ":" + port + "/" + uri;
        }
    }
}
