/*
 * Starts a Node mock process on a free loopback port and fills the fake host's ini sections so the
 * plugin's one network connects to it in external mode. It then initializes the plugin and blocks
 * until at least four device mappings exist and every mapped node is ready. The mock must print
 * READY before Plugin.Init runs, and RestartMock reuses the port the network was given. Tests join
 * the shared instance through the "zwave" collection, so state such as the devices made by
 * EnsureDevices carries over from one test to the next. Dispose shuts the plugin down and kills
 * the mock, and ignores errors from either step.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using HomeSeer.PluginSdk;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace HSPI_ZWavePlus.Tests
{
    /// <summary>
    /// One plugin (the Controller singleton) on a fake host, with one network in external mode at
    /// the device stand-in (stubs/zwave-mock) on 127.0.0.1 and a free port.
    /// </summary>
    public class ZWaveFixture : IDisposable
    {
        public Process Mock { get; private set; }
        public FakeHs Host;
        public IHsController HS { get; }
        internal Controller Plugin => Controller.GetInstance();
        internal NetworkController Network => Plugin.AllNetworkControllers.First();

        public ZWaveFixture()
        {
            // Walks up from the test assembly's folder until a parent holds
            // stubs/zwave-mock/node_modules. It gives up at the root, where GetDirectoryName
            // returns null.
            var dir = Path.GetDirectoryName(typeof(ZWaveFixture).Assembly.Location);
            while (dir != null && !Directory.Exists(Path.Combine(dir, "stubs", "zwave-mock", "node_modules"))) dir = Path.GetDirectoryName(dir);
            if (dir == null) throw new InvalidOperationException("stubs/zwave-mock with its node_modules not found (npm ci in stubs/zwave-mock)");

            // Binding port 0 lets the OS choose a free port. The listener is stopped at once so
            // the mock can bind that port itself.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            _mockDir = Path.Combine(dir, "stubs", "zwave-mock");
            StartMock(port);

            HS = FakeHs.Create(out Host);
            var general = Host.Section("ZWavePlus.ini", "GENERAL");
            // The id listed here must match the suffix of the NETWORK_CONTROLLER_ section filled
            // below.
            general["network_controller_ids"] = "test-net";
            general["log_to_file"] = "False";
            // The ZWAVE_TEST_LOG_LEVEL environment variable overrides the log level, which
            // defaults to Warning.
            general["log_level"] = Environment.GetEnvironmentVariable("ZWAVE_TEST_LOG_LEVEL") ?? "Warning";
            var net = Host.Section("ZWavePlus.ini", "NETWORK_CONTROLLER_test-net");
            net["external"] = "True";
            net["ip_address"] = "127.0.0.1";
            net["ws_port"] = port.ToString();

            Plugin.HS = HS;
            Plugin.Init();
            // Waits up to 90 s. WaitFor treats any exception from the condition as "not yet", so a
            // list that is not built yet only delays the check.
            if (!(WaitFor(() => Plugin.AllNetworkControllers.Any() && Network.ZWaveJsClientInitialized && Network.DeviceMappings.Count >= 4 && Network.DeviceMappingsList.All(m => m.ZWaveNode.ready), 90)))
            {
                // A constructor that throws leaves no instance for anyone to dispose, so the
                // plugin and mock are cleaned up here before the exception is raised.
                Dispose();
                throw new TimeoutException("the network did not start");
            }
        }

        private readonly string _mockDir;

        private void StartMock(int port)
        {
            // Stdin is redirected so Send can write lines to the mock, and stdout is redirected so
            // its READY line can be seen.
            Mock = Process.Start(new ProcessStartInfo("node", $"mock.js {port} --stdin")
            {
                WorkingDirectory = _mockDir,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
            });
            var ready = new ManualResetEventSlim();
            // Output lines are not read until BeginOutputReadLine, so attaching the handler first
            // means the READY line cannot be missed.
            Mock.OutputDataReceived += (s, e) => { if (e.Data != null && e.Data.StartsWith("READY")) ready.Set(); };
            Mock.BeginOutputReadLine();
            if (!ready.Wait(TimeSpan.FromSeconds(60))) throw new TimeoutException("the Z-Wave mock did not start");
        }

        /// <summary>Stops the device stand-in and starts it again on its port, as a restart of the Z-Wave JS server.</summary>
        public void RestartMock()
        {
            // WaitForExit makes sure the old process is gone before a new one starts on the same
            // port.
            Mock.Kill();
            Mock.WaitForExit();
            // Reuses the port the network holds, which is the one picked in the constructor.
            StartMock(Network.ZWaveJsWsPort);
        }

        private readonly object _devicesLock = new object();

        /// <summary>
        /// Creates the server devices of the network's nodes through the manage-devices page, once.
        /// </summary>
        public void EnsureDevices()
        {
            // The lock makes concurrent callers run one after another, and once the host has any
            // device, later calls do nothing.
            lock (_devicesLock)
            {
                if (Host.Devices.Any()) return;
                Post("manage-devices.html", new { request = "reimport-all-devices", home_id = Network.ZWaveHomeIdAsHex, node_id = "0" });
            }
        }

        /// <summary>The feature of node nodeId whose extra data names command class ccId.</summary>
        public HomeSeer.PluginSdk.Devices.HsFeature Feature(int nodeId, int ccId)
        {
            // Extra data is compared as strings, and First throws if no device or feature matches.
            var dev = Host.Devices.First(d => d.PlugExtraData.GetNamed("node_id") == nodeId.ToString());
            return Host.FeaturesOf(dev.Ref).First(f => f.PlugExtraData.GetNamed("cc_id") == ccId.ToString());
        }

        public void Send(string line) => Mock.StandardInput.WriteLine(line);

        /// <summary>Posts a page request as the browser would and returns the answer.</summary>
        public JObject Post(string page, object request)
        {
            // Request keys are written with '-' (home-id); the anonymous objects spell them home_id.
            var json = JObject.FromObject(request);
            var data = new JObject();
            // Only top-level property names are renamed; nested values are copied over unchanged.
            foreach (var p in json.Properties()) data[p.Name.Replace('_', '-')] = p.Value;
            // The answer is parsed as a JSON object, so an answer that is not an object throws
            // here.
            return JObject.Parse(Plugin.PostBackProc(page, data.ToString(Formatting.None), "admin", 1));
        }

        /// <summary>
        /// Polls every 200 ms until the deadline, then checks once more. Exceptions from that last
        /// check are not caught.
        /// </summary>
        public static bool WaitFor(Func<bool> condition, int seconds)
        {
            var end = DateTime.Now.AddSeconds(seconds);
            while (DateTime.Now < end)
            {
                try { if (condition()) return true; } catch (Exception) { }
                Thread.Sleep(200);
            }
            return condition();
        }

        public void Dispose()
        {
            // Each step has its own try, so a failing shutdown still lets the mock be killed.
            try { Plugin.Shutdown(); } catch (Exception) { }
            try { if (!Mock.HasExited) Mock.Kill(); } catch (Exception) { }
        }
    }

    /// <summary>
    /// Test classes marked Collection("zwave") share one ZWaveFixture and do not run in parallel
    /// with each other.
    /// </summary>
    [CollectionDefinition("zwave")]
    public class ZWaveCollection : ICollectionFixture<ZWaveFixture>
    {
    }
}
