// Stand-in for the notification server: serves /DesktopNotifier/{Register,Heartbeat,Authenticate,
// Triggers,Activate,Respond} over HTTPS on loopback from a JSON data file (settings, users,
// triggers with their security codes), and lets a person send a notification to the registered
// brokers (POST /admin/notify) or change the settings it hands out (PUT /admin/settings). Usage:
//   NotificationServer --data data.json --cert cert.pfx --password pw [--address 127.0.0.1] [--port 8443]
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using DNC;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

// Serves an HTTPS web app whose whole state lives in memory. The JSON data file is read once at
// startup into settings, user passwords and triggers. The maps below fill up as requests arrive,
// holding registered brokers, login tokens and sent notifications. Brokers register and send
// heartbeats to receive the current settings. Users log in for a token, which Triggers and
// Activate require. An activation or an admin notify sends a notification to every registered
// broker, and Respond looks the answer up among the notifications already sent.
var options = new Dictionary<string, string>();
// Reads arguments as "--name value" pairs, and a later pair overrides an earlier one. A trailing
// argument without a value is dropped. If data, cert or password is missing, the lookups below
// throw before the server starts.
for (int i = 0; i + 1 < args.Length; i += 2) options[args[i].TrimStart('-')] = args[i + 1];
var data = JObject.Parse(File.ReadAllText(options["data"]));
var settings = data["Settings"].ToObject<ClientSettings>();
var passwords = data["Users"].ToDictionary(u => (string)u["Username"], u => (string)u["Password"]);
// ToDictionary throws at startup on a duplicate trigger ID, and the user map above throws on a
// duplicate username. A trigger without a SecurityCode gets "", so an activation that sends no
// code (null) fails the comparison in Activate with 403.
var triggers = data["Triggers"].ToDictionary(t => (Guid)t["ID"], t => (trigger: t.ToObject<Trigger>(), code: (string)t["SecurityCode"] ?? ""));
var address = options.GetValueOrDefault("address", "127.0.0.1");
var certificate = X509CertificateLoader.LoadPkcs12FromFile(options["cert"], options["password"]);

// Brokers are keyed by URN, so a broker that registers again replaces its entry. Tokens map to the
// username that logged in, and nothing here removes them. Sent notifications are kept by Instance
// so that Respond can later find their inputs.
var brokers = new ConcurrentDictionary<string, Client>();
var tokens = new ConcurrentDictionary<string, string>();
var sent = new ConcurrentDictionary<Guid, Notification>();
// Brokers are trusted as the broker trusts this server: by the shared certificate's thumbprint.
var http = new HttpClient(new HttpClientHandler
{
    ServerCertificateCustomValidationCallback = (_, cert, _, _) => cert?.GetCertHashString() == certificate.GetCertHashString()
});

var builder = WebApplication.CreateBuilder();
builder.WebHost.ConfigureKestrel(k => k.Listen(IPAddress.Parse(address), int.Parse(options.GetValueOrDefault("port", "8443")), l => l.UseHttps(certificate)));
var app = builder.Build();

IResult Json(object value, int status = 200) => Results.Content(JsonConvert.SerializeObject(value), "application/json", Encoding.UTF8, status);
async Task<T> Body<T>(HttpRequest request) => JsonConvert.DeserializeObject<T>(await new StreamReader(request.Body).ReadToEndAsync());
// A broker that reports no IP gets the address its request came from. The entry is stored or
// replaced under its URN, so every Register and Heartbeat refreshes the address and port that
// Notify uses.
Client Known(Client client, HttpContext context)
{
    if (string.IsNullOrEmpty(client.IP)) client.IP = context.Connection.RemoteIpAddress.ToString();
    return brokers[client.URN] = client;
}

// Sends a notification to every registered broker and collects their answers.
async Task<Dictionary<string, string>> Notify(Notification notification)
{
    // The notification is stored before any delivery, so Respond can resolve its inputs even when
    // every broker is unreachable.
    sent[notification.Instance] = notification;
    var answers = new Dictionary<string, string>();
    // Brokers are called one after another, not in parallel. A broker that answers with an error
    // status still contributes its response body, and only an exception becomes "unreachable: …".
    foreach (var broker in brokers.Values)
    {
        try
        {
            // The path ends with the address this server listens on, and brokers are reached on
            // the IP and port they registered.
            var reply = await http.PostAsync($"https://{broker.IP}:{broker.Port}/Notification/{address}", new StringContent(notification.Serialize(), Encoding.UTF8, "application/json"));
            answers[broker.URN] = await reply.Content.ReadAsStringAsync();
        }
        catch (Exception e)
        {
            answers[broker.URN] = "unreachable: " + e.Message;
        }
    }
    return answers;
}

app.MapPost("/DesktopNotifier/Register", async (HttpContext c) =>
{
    var client = await Body<Client>(c.Request);
    // Register takes any non-empty URN. Heartbeat below answers 404 for a URN that has not
    // registered since this process started.
    if (string.IsNullOrEmpty(client?.URN)) return Results.BadRequest();
    Known(client, c);
    return Results.Content(settings.Serialize(), "application/json");
});
app.MapPost("/DesktopNotifier/Heartbeat", async (HttpContext c) =>
{
    var client = await Body<Client>(c.Request);
    if (client?.URN == null || !brokers.ContainsKey(client.URN)) return Results.NotFound();
    Known(client, c);
    return Results.Content(settings.Serialize(), "application/json");
});
app.MapPost("/DesktopNotifier/Authenticate", async (HttpRequest r) =>
{
    var login = AuthenticationRequest.Deserialize(await new StreamReader(r.Body).ReadToEndAsync());
    if (login == null || !passwords.TryGetValue(login.Username, out var password) || password != login.Password)
    {
        // A failed login still gets a JSON reply, with an empty token and status 401.
        return Json(new AuthenticationReply(""), 401);
    }
    // Format "N" gives 32 hex digits with no dashes.
    var token = Guid.NewGuid().ToString("N");
    tokens[token] = login.Username;
    return Json(new AuthenticationReply(token));
});
// The token is bound from the query string (?token=…), and a missing token gives 401.
app.MapGet("/DesktopNotifier/Triggers", (string token) =>
{
    if (token == null || !tokens.ContainsKey(token)) return Results.Unauthorized();
    return Json(triggers.Values.Select(t => t.trigger));
});
app.MapPost("/DesktopNotifier/Activate", async (HttpRequest r) =>
{
    var activation = Activation.Deserialize(await new StreamReader(r.Body).ReadToEndAsync());
    if (activation == null) return Results.BadRequest();
    ActivationResponse Answer(ActivationStatusType result, string status) => new ActivationResponse { TriggerID = activation.TriggerID, Result = result, Status = status };
    // The checks run in this order: login, then trigger, then security code. For example, a valid
    // token with an unknown trigger gets 404 even if its code is wrong.
    if (!tokens.TryGetValue(activation.Token ?? "", out var user)) return Json(Answer(ActivationStatusType.Error, "Not logged in"), 401);
    if (!triggers.TryGetValue(activation.TriggerID, out var trigger)) return Json(Answer(ActivationStatusType.Error, "Unknown trigger"), 404);
    if (trigger.trigger.RequiresSecurityCode && activation.SecurityCode != trigger.code) return Json(Answer(ActivationStatusType.Error, "Wrong security code"), 403);
    var notification = new Notification
    {
        Instance = Guid.NewGuid(),
        Priority = trigger.trigger.IsEmergency ? 10 : 5,
        Commands = new List<Command> { new TextCommand { Title = string.IsNullOrEmpty(activation.Title) ? trigger.trigger.Name : activation.Title, Body = activation.Body ?? "", Prompt = "", Color = "red" } },
        Inputs = new List<Response> { new Response(1, "Acknowledge", "I have seen this") }
    };
    // Waits until every broker has been tried before answering, but the caller never sees the
    // brokers' answers.
    await Notify(notification);
    return Json(Answer(ActivationStatusType.Success, $"{trigger.trigger.Name} activated by {user}"));
});
app.MapPost("/DesktopNotifier/Respond", async (HttpRequest r) =>
{
    var response = ResponseRequest.Deserialize(await new StreamReader(r.Body).ReadToEndAsync());
    // The result is null when the instance was never sent or has no input with that Id, and both
    // cases give 404.
    var input = response != null && sent.TryGetValue(response.InstanceId, out var notification) ? notification.Inputs.FirstOrDefault(i => i.Id == response.Id) : null;
    if (input == null) return Results.NotFound();
    Console.WriteLine($"Response {input.Action} to {response.InstanceId} from {response.URN}");
    return Json(new ResponseReply { Title = "Response recorded", Body = $"{input.Action} from {response.URN}", Prompt = "" });
});

// Returns the per-broker answers from Notify, keyed by URN.
app.MapPost("/admin/notify", async (HttpRequest r) => Json(await Notify(Notification.Deserialize(await new StreamReader(r.Body).ReadToEndAsync()))));
// The lambdas capture the settings variable itself, so later Register and Heartbeat replies carry
// the new settings.
app.MapPut("/admin/settings", async (HttpRequest r) => { settings = await Body<ClientSettings>(r); return Results.Ok(); });
app.MapGet("/admin/brokers", () => Json(brokers.Values));

app.Run();
