/*
 * Posts content to a remote push endpoint as a JSON body of URN, path, content and MIME type, with
 * Basic auth set by SetAuth. Requests go through TimeoutHandler with a 10 second limit. Push
 * returns the response body on success, and null on a non-success status or any exception.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using log4net;
using Newtonsoft.Json;

namespace IOTDevice
{
    public class PushClient
    {
        private const string pushUrl = "https://remote-api.example/push";

        class PushRequest
        {
            public string URN { get; set; }

            public string Path { get; set; }
            public string Content { get; set; }

            public string MimeType { get; set; }
        }

        private readonly HttpClient client;

        private readonly ILog log;

        public PushClient(ILog log)
        {
            this.log = log;
            TimeoutHandler handler = new TimeoutHandler
            {
                DefaultTimeout = TimeSpan.FromSeconds(10),
                InnerHandler = new HttpClientHandler()
            };
            client = new HttpClient(handler);
        }

        public void SetAuth(int accountId, Guid authGuid)
        {
            var authString = $"{accountId}:{authGuid}";
            // Basic scheme: "accountId:guid" is Base64-encoded, so account 42 gives "Basic "
            // followed by the Base64 of "42:" and the GUID.
            var pair = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(authString));

            // Removing first lets repeated calls replace the header instead of adding a second
            // value.
            client.DefaultRequestHeaders.Remove("Authorization");
            client.DefaultRequestHeaders.Add("Authorization", pair);
        }

        public async Task<string> Push(string urn, string path, string content, string mime)
        {
            try
            {
                string jsonPayload = JsonConvert.SerializeObject(new PushRequest
                {
                    URN = urn,
                    Path = path,
                    Content = content,
                    MimeType = mime
                });

                var httpContent = new StringContent(jsonPayload, Encoding.UTF8, "application/json");
                var response = await client.PostAsync(pushUrl, httpContent);

                // A non-success status is not logged and falls through to return null.
                if (response.IsSuccessStatusCode)
                {
                    return await response.Content.ReadAsStringAsync();
                }
            }
            catch (Exception)
            {
                // Only the URN is logged; the exception itself is dropped.
                log.Error($"Unable to push to remote: {urn}");
            }

            return null;
        }
    }
}
