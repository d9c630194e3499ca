/*
 * Registers a device or module with a remote API and returns the key from its JSON response, or
 * null on failure. It uses the same setup as PushClient: Basic auth from SetAuth, and an
 * HttpClient behind a 10 second TimeoutHandler.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using log4net;
using Newtonsoft.Json;

namespace IOTDevice
{
    public class RegisterClient
    {
        private const string registerUrl = "https://remote-api.example/register";

        /// <summary>
        /// Sent by name through ToString, as "Device" or "Module".
        /// </summary>
        public enum RegisterType
        {
            Device,
            Module
        }

        protected class RegisterRequest
        {
            public string Type { get; set; }
            public string URN { get; set; }

            public string Version { get; set; }
        }

        protected class RegisterResponse
        {
            public string Key { get; set; }
        }

        private readonly HttpClient client;

        private readonly ILog log;

        public RegisterClient(ILog log)
        {
            this.log = log;
            var handler = new TimeoutHandler
            {
                DefaultTimeout = TimeSpan.FromSeconds(10),
                InnerHandler = new HttpClientHandler()
            };
            client = new HttpClient(handler);
        }

        public void SetAuth(int accountId, Guid authGuid)
        {
            var authString = $"{accountId}:{authGuid}";
            var pair = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(authString));

            // Removing first lets repeated calls replace the credentials instead of adding a
            // second header value.
            client.DefaultRequestHeaders.Remove("Authorization");
            client.DefaultRequestHeaders.Add("Authorization", pair);
        }

        public async Task<string> Register(RegisterType type, string urn, string version)
        {
            try
            {
                string jsonPayload = JsonConvert.SerializeObject(new RegisterRequest
                {
                    Type = type.ToString(),
                    URN = urn,
                    Version = version
                });

                var httpContent = new StringContent(jsonPayload, Encoding.UTF8, "application/json");
                var response = await client.PostAsync(registerUrl, httpContent);

                if (response.IsSuccessStatusCode)
                {
                    // A body without "Key" returns null after logging success. A body that
                    // deserializes to null throws at responseObj.Key and ends in the catch below.
                    var responseObj = JsonConvert.DeserializeObject<RegisterResponse>(await response.Content.ReadAsStringAsync());

                    log.Debug($"Registered remote {type}: {urn}");
                    return responseObj.Key;
                }

                // Non-success statuses are logged with their code and return null.
                log.Warn($"Failed to register remote {type}: {urn} ({response.StatusCode})");
            } 
            catch (Exception ex)
            {
                // Timeouts from TimeoutHandler, network errors and JSON errors all end here and
                // return null.
                log.Error($"Unable to register remote {type}: {urn}", ex);
            }

            return null;
        }
    }
}
