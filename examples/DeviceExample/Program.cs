// Registers a device with the remote API, connects it to the hub, sends an event and answers a
// direct method that a push through the remote API sets off. Run against stubs/CloudServer.
using System;
using System.Net.Http;
using System.Threading.Tasks;
using IOTDevice;
using IOTModels.Message;
using IOTModels.Message.DNC;
using log4net;

var log = LogManager.GetLogger("DeviceExample");
var account = 7;
var remoteKey = Guid.Parse("5f0c2a4e-8d1b-4c7e-9a3f-2b6d8e1f4a90");
var urn = "urn:dnc:example";

var register = new RegisterClient(log);
register.SetAuth(account, remoteKey);
var key = await register.Register(RegisterClient.RegisterType.Device, urn, "1.0.0");
Console.WriteLine($"device key: {key}");

using var device = new IOTClient(log);
Console.WriteLine($"connected: {await device.Connect(urn, key)}");
await device.AddInvokeCallback<DNCPostMessage>(message =>
{
    Console.WriteLine($"direct method {message.Type}: {message.Payload}");
    return ("handled " + message.Payload, 200);
});

await device.Send(new HeartbeatMessage { SequenceNumber = 1 });
await Task.Delay(500);
using var http = new HttpClient();
Console.WriteLine("hub holds: " + await http.GetStringAsync($"https://iot-hub.example/admin/devices/{urn}"));

var push = new PushClient(log);
push.SetAuth(account, remoteKey);
Console.WriteLine("push reply: " + await push.Push(urn, "/example", "hello device", "text/plain"));
await device.Close();
