/*
 * Waits for three messages (bridge state, device list, group list) and prints what they filled in.
 * It then toggles one device by friendly name and prints the values of its next update. Exit code
 * 1 means those messages did not arrive within 10 s.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Newtonsoft.Json;
using Zigbee2MqttNet;

// Example: Example [port] [device]. Connects to the broker on 127.0.0.1, prints the bridge's devices
// and groups, toggles one device and prints its new state.
int port = args.Length > 0 ? int.Parse(args[0]) : 1883;
var client = new Zigbee2MqttClient("127.0.0.1", port, clientId: "Zigbee2MqttNet-example");
// Counts three signals. The IsSet guard stops a repeated message from calling Signal past zero,
// which would throw.
var lists = new CountdownEvent(3);
client.BridgeStateEvent += (s, e) => { if (!lists.IsSet) lists.Signal(); };
client.DeviceDefinitionListEvent += (s, e) => { if (!lists.IsSet) lists.Signal(); };
client.GroupDefinitionListEvent += (s, e) => { if (!lists.IsSet) lists.Signal(); };
client.Start();
if (!lists.Wait(TimeSpan.FromSeconds(10)))
{
    Console.Error.WriteLine("No bridge state, devices and groups from a bridge on 127.0.0.1:" + port);
    return 1;
}

Console.WriteLine("Bridge " + client.BridgeState.State);
foreach (var d in client.Devices)
    Console.WriteLine($"device {d.IeeeAddress} '{d.FriendlyName}' {d.Type} {d.Definition?.Vendor} {d.Definition?.Model}");
foreach (var g in client.Groups)
    Console.WriteLine($"group {g.Id} '{g.FriendlyName}', {g.Members?.Count ?? 0} members");

// Without a second argument, it picks the first device whose Type is not "Coordinator"; First
// throws if there is none.
string name = args.Length > 1 ? args[1] : client.Devices.First(d => d.Type != "Coordinator").FriendlyName;
var update = new ManualResetEventSlim();
Dictionary<string, object> state = null;
// The handler is attached before the command is sent, so a fast reply is still caught.
client.DeviceUpdateEvent += (s, e) => { if (e.DeviceFriendlyName == name) { state = e.Values; update.Set(); } };
client.SendDeviceCommand(name, new Dictionary<string, object> { { "state", "TOGGLE" } });
Console.WriteLine(update.Wait(TimeSpan.FromSeconds(10))
    ? $"'{name}' now: {JsonConvert.SerializeObject(state)}"
    : $"'{name}' sent no new state");
client.Stop();
return 0;
