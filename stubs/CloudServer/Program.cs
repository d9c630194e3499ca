// Stand-in for the IoT hub (https://iot-hub.example) and the remote API (https://remote-api.example):
// one HTTPS server on loopback that plays both. It issues device keys, keeps twins, queued
// cloud-to-device messages and received events, relays direct methods to devices that long-poll it,
// and has /admin routes for a person. Usage:
//   CloudServer --accounts accounts.json --cert cert.pfx --password pw [--port 443]
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using IOTModels.API;
using IOTModels.Message.DNC;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

// Reads "--name value" argument pairs and the account keys file, then serves every route from one
// HTTPS listener on loopback, keeping all state in Hub.Devices, keyed by URN. Account routes check
// Basic accountId:remoteKey, and device routes check the device's key. A direct method reaches a
// device in three steps: Hub.Invoke queues a "method" item on Pending, the device's long-polling
// /poll picks it up, and the device's POST to /methods/{requestId} completes the waiting call; if
// no answer comes within 30 seconds, the caller gets 504. Cloud messages flow from Messages to
// /messages, and each stays in Locked under its token until a DELETE; if not deleted within a
// minute, it is handed out again. A device counts as Connected only while it is open and has
// polled within the last 30 seconds, and otherwise Invoke answers 404.
var options = new Dictionary<string, string>();
for (int i = 0; i + 1 < args.Length; i += 2) options[args[i].TrimStart('-')] = args[i + 1];
var accounts = JObject.Parse(File.ReadAllText(options["accounts"]))["Accounts"]
    .ToDictionary(a => (int)a["AccountId"], a => Guid.Parse((string)a["RemoteKey"]));
var hub = new Hub();

var builder = WebApplication.CreateBuilder();
builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Loopback, int.Parse(options.GetValueOrDefault("port", "443")),
    l => l.UseHttps(options["cert"], options["password"])));
var app = builder.Build();

IResult Json(object value, int status = 200) => Results.Content(JsonConvert.SerializeObject(value), "application/json", Encoding.UTF8, status);
async Task<T> Body<T>(HttpRequest request) => JsonConvert.DeserializeObject<T>(await new StreamReader(request.Body).ReadToEndAsync());
string[] Basic(HttpRequest request)
{
    var header = request.Headers.Authorization.ToString();
    if (!header.StartsWith("Basic ")) return null;
    string pair;
    try { pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6))); } catch (FormatException) { return null; }
    // Split at the last colon: a device's URN may hold colons, its key and the account key do not.
    var at = pair.LastIndexOf(':');
    return at < 0 ? null : new[] { pair.Substring(0, at), pair.Substring(at + 1) };
}
// Account callers (RegisterClient, PushClient) send Basic accountId:remoteKey.
int? Account(HttpRequest request)
{
    var pair = Basic(request);
    return pair?.Length == 2 && int.TryParse(pair[0], out var id) && accounts.TryGetValue(id, out var key) && Guid.TryParse(pair[1], out var given) && key == given ? id : null;
}
// Device callers send Basic urn:key (RemoteClient) or "SharedAccessKey key" (the device SDK stand-in).
Device Caller(HttpRequest request, string id = null)
{
    var header = request.Headers.Authorization.ToString();
    string urn = id, key = null;
    if (header.StartsWith("SharedAccessKey ")) key = header.Substring(16);
    else if (Basic(request) is { Length: 2 } pair) (urn, key) = (pair[0], pair[1]);
    return urn != null && hub.Devices.TryGetValue(urn, out var device) && device.Key == key ? device : null;
}

// ---- remote API ----
app.MapPost("/register", async (HttpRequest request) =>
{
    if (Account(request) is not int account) return Results.Unauthorized();
    var register = await Body<RegisterDevice>(request);
    if (string.IsNullOrEmpty(register?.URN)) return Results.BadRequest();
    var device = hub.Devices.GetOrAdd(register.URN, urn => new Device { URN = urn, AccountId = account, Key = Convert.ToBase64String(Guid.NewGuid().ToByteArray()) });
    if (device.AccountId != account) return Results.Conflict();
    device.Version = register.Version;
    return Json(new DeviceAuthentication { Key = device.Key });
});
app.MapPost("/push", async (HttpRequest request) =>
{
    if (Account(request) is not int account) return Results.Unauthorized();
    var push = await Body<PushRequest>(request);
    if (push?.URN == null || !hub.Devices.TryGetValue(push.URN, out var device) || device.AccountId != account) return Results.NotFound();
    var post = new DNCPostMessage { URN = push.URN, Path = push.Path, Payload = push.Content, MimeType = push.MimeType, AccountId = account };
    var (status, payload) = await hub.Invoke(device, nameof(DNCPostMessage), JsonConvert.SerializeObject(post));
    return Json(new PushResponse { Status = status, DeviceId = device.URN, Payload = payload });
});
// Activate and respond go to the caller's other connected devices; the first that answers 200 wins.
async Task<IResult> Relay<T>(HttpRequest request, Action<T, Device> stamp)
{
    if (Caller(request) is not Device caller) return Results.Unauthorized();
    var message = await Body<T>(request);
    stamp(message, caller);
    foreach (var device in hub.Devices.Values.Where(d => d != caller && d.AccountId == caller.AccountId && d.Connected))
    {
        var (status, payload) = await hub.Invoke(device, typeof(T).Name, JsonConvert.SerializeObject(message));
        if (status == 200) return Results.Content(payload, "application/json");
    }
    return Results.NotFound();
}
app.MapPost("/dnc/activate", (HttpRequest r) => Relay<DNCActivateMessage>(r, (m, d) => { m.AccountId = d.AccountId; m.URN = d.URN; }));
app.MapPost("/dnc/respond", (HttpRequest r) => Relay<DNCResponseMessage>(r, (m, d) => { m.AccountId = d.AccountId; }));
app.MapPost("/dnc/update", async (HttpRequest request) =>
{
    if (Caller(request) is not Device caller) return Results.Unauthorized();
    var update = await Body<DNCUpdateMessage>(request);
    var registered = update?.URN != null && hub.Devices.TryGetValue(update.URN, out var device) && device.AccountId == caller.AccountId;
    if (registered) hub.Devices[update.URN].Update = update;
    return Json(new DNCUpdateReply { Success = registered });
});

// ---- hub, for the device SDK stand-in ----
app.MapPost("/devices/{id}/open", (HttpRequest r, string id) => Caller(r, id) is Device d ? Results.Ok(d.Open = true) : Results.Unauthorized());
app.MapPost("/devices/{id}/close", (HttpRequest r, string id) => Caller(r, id) is Device d ? Results.Ok(d.Open = false) : Results.Unauthorized());
app.MapGet("/devices/{id}/twin", (HttpRequest r, string id) => Caller(r, id) is Device d ? Json(d.Desired) : Results.Unauthorized());
app.MapGet("/devices/{id}/poll", async (HttpRequest r, string id) =>
{
    if (Caller(r, id) is not Device d) return Results.Unauthorized();
    d.LastSeen = DateTime.UtcNow;
    var items = new List<JObject>();
    using (var wait = CancellationTokenSource.CreateLinkedTokenSource(r.HttpContext.RequestAborted))
    {
        wait.CancelAfter(TimeSpan.FromSeconds(10));
        try { items.Add(await d.Pending.Reader.ReadAsync(wait.Token)); } catch (OperationCanceledException) { }
    }
    while (d.Pending.Reader.TryRead(out var more)) items.Add(more);
    d.LastSeen = DateTime.UtcNow;
    return Json(items);
});
app.MapPost("/devices/{id}/methods/{requestId}", async (HttpRequest r, string id, string requestId) =>
{
    if (Caller(r, id) is not Device d) return Results.Unauthorized();
    var reply = await Body<JObject>(r);
    if (d.Calls.TryRemove(requestId, out var call)) call.TrySetResult(((int)reply["Status"], (string)reply["Payload"]));
    return Results.Ok();
});
app.MapGet("/devices/{id}/messages", async (HttpRequest r, string id) =>
{
    if (Caller(r, id) is not Device d) return Results.Unauthorized();
    // A message received but not completed within a minute is delivered again.
    var stale = d.Locked.FirstOrDefault(m => m.Value.Taken < DateTime.UtcNow.AddMinutes(-1));
    if (stale.Value != null) { stale.Value.Taken = DateTime.UtcNow; return Json(new { LockToken = stale.Key, stale.Value.Body }); }
    using var wait = CancellationTokenSource.CreateLinkedTokenSource(r.HttpContext.RequestAborted);
    wait.CancelAfter(TimeSpan.FromSeconds(10));
    try
    {
        var message = await d.Messages.Reader.ReadAsync(wait.Token);
        var token = Guid.NewGuid().ToString();
        message.Taken = DateTime.UtcNow;
        d.Locked[token] = message;
        return Json(new { LockToken = token, message.Body });
    }
    catch (OperationCanceledException) { return Results.NoContent(); }
});
app.MapDelete("/devices/{id}/messages/{token}", (HttpRequest r, string id, string token) =>
    Caller(r, id) is Device d ? (d.Locked.TryRemove(token, out _) ? Results.Ok() : Results.NotFound()) : Results.Unauthorized());
app.MapPost("/devices/{id}/events", async (HttpRequest r, string id) =>
{
    if (Caller(r, id) is not Device d) return Results.Unauthorized();
    d.Events.Enqueue(await Body<JObject>(r));
    return Results.Ok();
});

// ---- for a person (and the tests): invoke a method, send a message, set the twin, read a device ----
app.MapPost("/admin/devices/{id}/methods/{name}", async (HttpRequest r, string id, string name) =>
{
    if (!hub.Devices.TryGetValue(id, out var d)) return Results.NotFound();
    var (status, payload) = await hub.Invoke(d, name, await new StreamReader(r.Body).ReadToEndAsync());
    return Json(new { Status = status, Payload = payload });
});
app.MapPost("/admin/devices/{id}/messages", async (HttpRequest r, string id) =>
{
    if (!hub.Devices.TryGetValue(id, out var d)) return Results.NotFound();
    await d.Messages.Writer.WriteAsync(new CloudMessage { Body = await new StreamReader(r.Body).ReadToEndAsync() });
    return Results.Ok();
});
app.MapPut("/admin/devices/{id}/twin", async (HttpRequest r, string id) =>
{
    if (!hub.Devices.TryGetValue(id, out var d)) return Results.NotFound();
    d.Desired = await Body<JObject>(r);
    await d.Pending.Writer.WriteAsync(new JObject { ["Kind"] = "twin", ["Desired"] = d.Desired });
    return Results.Ok();
});
app.MapGet("/admin/devices/{id}", (string id) => hub.Devices.TryGetValue(id, out var d)
    ? Json(new { d.URN, d.AccountId, d.Version, d.Connected, d.Desired, Events = d.Events.ToArray(), d.Update })
    : Results.NotFound());

app.Run();

class CloudMessage
{
    public string Body;
    public DateTime Taken;
}

class Device
{
    public string URN, Key, Version;
    public int AccountId;
    public bool Open;
    public DateTime LastSeen = DateTime.UtcNow;
    public bool Connected => Open && LastSeen > DateTime.UtcNow.AddSeconds(-30);
    public JObject Desired = new JObject();
    public DNCUpdateMessage Update;
    public readonly ConcurrentQueue<JObject> Events = new ConcurrentQueue<JObject>();
    public readonly Channel<JObject> Pending = Channel.CreateUnbounded<JObject>();
    public readonly Channel<CloudMessage> Messages = Channel.CreateUnbounded<CloudMessage>();
    public readonly ConcurrentDictionary<string, CloudMessage> Locked = new ConcurrentDictionary<string, CloudMessage>();
    public readonly ConcurrentDictionary<string, TaskCompletionSource<(int, string)>> Calls = new ConcurrentDictionary<string, TaskCompletionSource<(int, string)>>();
}

class Hub
{
    public readonly ConcurrentDictionary<string, Device> Devices = new ConcurrentDictionary<string, Device>();

    /// <summary>Queues a direct method for the device's next poll and waits up to 30 seconds for its answer.</summary>
    public async Task<(int status, string payload)> Invoke(Device device, string name, string payload)
    {
        if (!device.Connected) return (404, "Device not connected");
        var id = Guid.NewGuid().ToString();
        var call = new TaskCompletionSource<(int, string)>(TaskCreationOptions.RunContinuationsAsynchronously);
        device.Calls[id] = call;
        await device.Pending.Writer.WriteAsync(new JObject { ["Kind"] = "method", ["Id"] = id, ["Name"] = name, ["Payload"] = payload });
        if (await Task.WhenAny(call.Task, Task.Delay(TimeSpan.FromSeconds(30))) == call.Task) return call.Task.Result;
        device.Calls.TryRemove(id, out _);
        return (504, "Device did not answer");
    }
}
