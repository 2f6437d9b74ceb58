/*
 * Sends a blocking GET to the node's service URL plus the query from Compositer.UrlComposite and
 * returns the response body as text. Callers set NetworkAddress and the parameters on the
 * Compositer property before calling Exec, and each call creates a new HttpClient.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using static Teltatro.Pool.Globals.Declare;

namespace Teltatro.Pool.Server
{
    public class ServerExecuterCommand
    {
        private readonly NodeType m_nodeTyp;
        public ServerExecuterCommand(NodeType nodeTyp)
        {
            m_nodeTyp = nodeTyp;
            Compositer = new Compositer(m_nodeTyp);
        }
        public Compositer Compositer { get; }

        public string Exec()
        {
            try
            {
                HttpClient client = new HttpClient();
                client.BaseAddress = Compositer.URLService;
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                var command = Compositer.URLService + Compositer.UrlComposite();
                var response = client.GetAsync(command).Result;
                if (response.IsSuccessStatusCode)
                {
                   return response.Content.ReadAsStringAsync().Result;
                }
                else
                    throw new Exception($"Service Return: StatusCode {response.StatusCode} / ReasonPhrase{response.ReasonPhrase}");
            }
            catch (Exception)
            {
                // Any failure returns "0", including a non-success status through the throw above,
                // so a caller cannot tell it apart from a body of "0".
                return "0";
            }
        }
    }
}
