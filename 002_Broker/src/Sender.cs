/*
 * Wraps one HttpClient for HTTPS calls to notifier devices, with an optional client certificate
 * and a ten-second default timeout set on the handler chain. GetURI builds a request address from
 * a device ip, the port given at construction and one of the endpoint-name constants. Get and Post
 * both go through Send, which catches its failures and returns HttpStatusCode.Unused with an empty
 * body instead. Dispose releases the HttpClient, so a Sender should be disposed once it will make
 * no more requests.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;

namespace Broker
{
    public class Sender : IDisposable
    {
        private static readonly string NotifierUriFormat = "https://{0}:{1}/DesktopNotifier/{2}";
        public static readonly string Register = "Register";
        public static readonly string Heartbeat = "Heartbeat";
        public static readonly string Token = "Token";
        public static readonly string Activate = "Activate";
        public static readonly string Triggers = "Triggers";
        public static readonly string Respond = "Respond";
        /// <summary>
        /// The Login name maps to the "Authenticate" endpoint; each other name matches its path.
        /// </summary>
        public static readonly string Login = "Authenticate";

        private readonly HttpClient httpClient;
        private readonly IOTDevice.TimeoutHandler timeoutHandler;
        private readonly X509Certificate2 Cert;
        private readonly int Port;

        public Sender(X509Certificate2 cert, int port)
        {
            var handler = new HttpClientHandler();
            Cert = cert;
            Port = port;
            // override the callback to allow for expired certificates to still be trusted 
            if (Cert != null)
            {
                handler.ClientCertificates.Add(Cert);
                // When a client certificate is given, this replaces the default server certificate
                // check. The server is accepted if its certificate, or any certificate in the
                // built chain, has the same hash as the client certificate, and rejected
                // otherwise, whatever SslPolicyErrors reports. Without a client certificate, the
                // default check applies.
                handler.ServerCertificateCustomValidationCallback += delegate (HttpRequestMessage sender, X509Certificate2 cert2, X509Chain chain, System.Net.Security.SslPolicyErrors error)
                {
                    // always allow if the finger prints are the same as the client cert
                    var clientThumb = Cert.GetCertHashString();
                    bool valid = clientThumb.Equals(cert2.GetCertHashString());
                    // allow as long as a thumbprint in the chain matches the cert
                    foreach (var element in chain.ChainElements)
                    {
                        if (clientThumb.Equals(element.Certificate.GetCertHashString())) { valid = true; }
                    }
                    return valid;
                };
            }
            // The timeout handler is placed in front of the HttpClientHandler, so every request
            // passes through it before reaching the certificate handler.
            timeoutHandler = new IOTDevice.TimeoutHandler();
            // create the client with custom finger print support
            timeoutHandler.DefaultTimeout = TimeSpan.FromSeconds(10);
            timeoutHandler.InnerHandler = handler;
            httpClient = new HttpClient(timeoutHandler)
            {
                DefaultRequestHeaders =
                {
                    { "User-Agent", "MeldaLor" },
                    { "Connection", "close" }
                }
            };
            // With Expect: 100-continue turned off, POST bodies are sent with the headers instead
            // of waiting for the server's interim reply.
            httpClient.DefaultRequestHeaders.ExpectContinue = false;
        }

        public async Task<(HttpStatusCode, string)> Send(string uri, string message, bool POST, bool hideContent = false, bool hideResponse = false)
        {
            // Unused marks a request that never got a response. A reply with an error status such
            // as 404 comes back with its status and body, since SendAsync does not throw for it.
            HttpStatusCode statusCode = HttpStatusCode.Unused;
            string response = "";
            try
            {
                // hideContent and hideResponse change only what is logged; the request and the
                // returned body are the same either way.
                Logger.Log.Debug("Attempting HTTP connection to '" + uri + "' " + (hideContent ? "[redacted]" : message));
                HttpRequestMessage request;
                if (POST)
                {
                    // POST bodies are sent as UTF-8 with media type text/json. GET requests carry
                    // no body, so message is ignored for them.
                    request = new HttpRequestMessage(HttpMethod.Post, uri)
                    {
                        Content = new StringContent(message, Encoding.UTF8, "text/json")
                    };
                }
                else
                {
                    request = new HttpRequestMessage(HttpMethod.Get, uri);
                }
                var httpResponse = await httpClient.SendAsync(request);
                response = await httpResponse.Content.ReadAsStringAsync();
                statusCode = httpResponse.StatusCode;
                Logger.Log.Debug($"HTTP response: {httpResponse.StatusCode} {(hideResponse ? "[redacted]" : response)}");
            }
            catch (TimeoutException)
            {
                Logger.Log.Error("Request failed for " + uri + " - operation timed out.");
            }
            catch (HttpRequestException)
            {
                Logger.Log.Error("Request failed for " + uri + " - connection refused.");
            }
            catch (Exception e)
            {
                Logger.Log.Error("Request failed for " + uri + ".", e);
                var info = e.InnerException?.Message + " " + e.InnerException?.InnerException?.Message;
                if (!string.IsNullOrWhiteSpace(info))
                {
                    Logger.Log.Error(info);
                }
                if (e.InnerException is System.IO.FileNotFoundException)
                {
                    // for some reason ncalc sometimes throws a file not found exception on a trigger after a long period of time
                    Logger.Log.Warn("File not found exception; attempting restart");
                    // Environment.Exit ends the process, so this branch never returns to the
                    // caller. Program.Dispose gets up to five seconds before that happens.
                    Program.Dispose().Wait(5000); //cleanup anything else we can from the old client (since this most likely will be disposed off)
                    Environment.Exit(1);
                }
            }
            return (statusCode, response);
        }

        public async Task<(HttpStatusCode, string)> Get(string uri)
        {
            return await Send(uri, "", POST: false);
        }

        public async Task<(HttpStatusCode, string)> Post(string uri, string message, bool hideContent = false, bool hideResponse = false)
        {
            return await Send(uri, message, POST: true, hideContent, hideResponse);
        }

        /// <summary>
        /// Format a URI for a device with this client's port
        /// </summary>
        /// <param name="ip"></param>
        /// <param name="endpoint"></param>
        /// <returns></returns>
        public string GetURI(string ip, string endpoint)
        {
            // With Port 8443, ip "dev1" and Sender.Register, the result is https to host dev1:8443
            // with path /DesktopNotifier/Register.
            return string.Format(NotifierUriFormat, ip, Port, endpoint);
        }

        public void Dispose()
        {
            // Disposing the HttpClient also disposes the handler chain it was built with, which
            // includes the certificate handler.
            httpClient.Dispose();
        }
    }
}
