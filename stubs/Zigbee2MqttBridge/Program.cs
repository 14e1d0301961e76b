// Starts the zigbee2mqtt bridge stand-in: Zigbee2MqttBridge [--host 127.0.0.1] [--port 1883] [--base zigbee2mqtt] [--devices devices.json] [--broker]
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace Zigbee2MqttBridge
{
    /// <summary>
    /// Parses options (exit code 2 on an unknown one), optionally starts a broker on the same port,
    /// runs a Bridge until Ctrl+C or process exit, then stops the bridge before the broker.
    /// </summary>
    public static class Program
    {
        public static async Task<int> Main(string[] args)
        {
            string host = "127.0.0.1", baseTopic = "zigbee2mqtt";
            string devices = Path.Combine(AppContext.BaseDirectory, "devices.json");
            int port = 1883;
            bool broker = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--host": host = args[++i]; break;
                    case "--port": port = int.Parse(args[++i]); break;
                    case "--base": baseTopic = args[++i]; break;
                    case "--devices": devices = args[++i]; break;
                    case "--broker": broker = true; break;
                    default:
                        Console.Error.WriteLine("usage: Zigbee2MqttBridge [--host 127.0.0.1] [--port 1883] [--base zigbee2mqtt] [--devices devices.json] [--broker]");
                        return 2;
                }
            }

            // The in-process broker listens on 127.0.0.1 only.
            using var server = broker ? await Bridge.StartBrokerAsync(port) : null;
            using var bridge = new Bridge(devices, host, port, baseTopic);
            await bridge.StartAsync();
            Console.WriteLine($"Bridge stand-in on {host}:{port}, base topic '{baseTopic}'{(broker ? ", with its own broker" : "")}. Ctrl+C stops it.");

            var stop = new TaskCompletionSource();
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.TrySetResult(); };
            AppDomain.CurrentDomain.ProcessExit += (s, e) => stop.TrySetResult();
            await stop.Task;
            await bridge.StopAsync();
            if (server != null) await server.StopAsync(new MQTTnet.Server.MqttServerStopOptions());
            return 0;
        }
    }
}
