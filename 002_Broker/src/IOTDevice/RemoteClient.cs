/*
 * Posts device messages as JSON to three fixed endpoints and turns successful replies back into
 * typed reply objects. SetAuth must be called first; until then each send returns default without
 * making a request. All three public calls share one HttpClient, whose Basic authorization header
 * SetAuth replaces. Non-success statuses and exceptions are logged and also yield default, so
 * callers must check the result.
 */
using IOTModels.Message.DNC;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace IOTDevice
{
    public class RemoteClient
    {
        const string activateUrl = "https://remote-api.example/dnc/activate";
        const string respondUrl = "https://remote-api.example/dnc/respond";
        const string updateUrl = "https://remote-api.example/dnc/update"; 

        private readonly HttpClient client;
        private readonly log4net.ILog log;
        private bool authSet = false;
        private object authLock = new object();

        public RemoteClient(log4net.ILog log)
        {
            this.log = log;

            var requestHandler = new TimeoutHandler
            {
                DefaultTimeout = TimeSpan.FromSeconds(30),
                InnerHandler = new HttpClientHandler()
            };

            client = new HttpClient(requestHandler);
        }

        public void SetAuth(string deviceId, string deviceKey)
        {
            lock(authLock)
            {
                string credentials = $"{deviceId}:{deviceKey}";
                // Basic scheme: "id:key" is UTF-8 encoded and then Base64 encoded, so "a:b"
                // becomes "Basic YTpi".
                string encoded = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials));
                // Removing before adding lets repeated SetAuth calls replace the credentials
                // instead of stacking a second header value.
                client.DefaultRequestHeaders.Remove("Authorization");
                client.DefaultRequestHeaders.Add("Authorization", encoded);
                authSet = true;
            }
        }

        public async Task<DNCActivateReply> Activate(DNCActivateMessage request)
        {
            // Passing true keeps the activation payload out of the debug log; only the URL is
            // logged.
            return await Send<DNCActivateMessage, DNCActivateReply>(request, activateUrl, true);
        }

        public async Task<DNCResponseReply> Respond(DNCResponseMessage request)
        {
            return await Send<DNCResponseMessage, DNCResponseReply>(request, respondUrl);
        }

        public async Task<DNCUpdateReply> UpdateRegistration(DNCUpdateMessage request)
        {
            return await Send<DNCUpdateMessage, DNCUpdateReply>(request, updateUrl);
        }

        private async Task<R> Send<M, R>(M request, string url, bool hideContent = false)
        {
            // Without credentials nothing is sent or logged, and the caller simply gets default.
            if (!authSet) return default;
            try
            {
                string json = JsonConvert.SerializeObject(request);
                log.Debug("Sending to '" + url + "' " + (hideContent ? "[redacted]" : json));
                var response = await client.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json"));
                if (response.IsSuccessStatusCode)
                {
                    string responseBody = await response.Content.ReadAsStringAsync();
                    return JsonConvert.DeserializeObject<R>(responseBody);
                } 
                else
                {
                    // The error body is only logged; execution falls through to the default return
                    // instead of deserializing.
                    log.Warn($"Non-success status code {response.StatusCode} { await response.Content?.ReadAsStringAsync() }");
                }
            } 
            catch (Exception e)
            {
                log.Error("Unable to send", e);
            }
            return default;
        }
    }
}
