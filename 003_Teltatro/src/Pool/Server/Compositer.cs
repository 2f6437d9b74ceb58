/*
 * Builds the HTTP address of one node's service. URLService picks the API path from the NodeType
 * passed to the constructor, takes the host from NetworkAddress and uses port 7744. UrlComposite
 * turns the collected parameters into a query string. NetworkAddress must be set before URLService
 * is read, because the host is null until then.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using static Teltatro.Pool.Globals.Declare;

namespace Teltatro.Pool.Server
{
    public class Compositer
    {
        NodeType m_nodeTyp;
        IPAddress m_ipAdress;
        Dictionary<string, string> m_params;
        public Compositer(NodeType nodeTyp)
        {
            m_nodeTyp = nodeTyp;
        }

        public Uri URLService
        {
            get
            {
                var s = "";
                // Any NodeType other than PanelRig and PingRig leaves the path empty, so the URL
                // ends in /api/.
                switch (m_nodeTyp)
                {
                    case NodeType.PanelRig:
                        s = "AriadneHardwareInfo";
                        break;
                    case NodeType.PingRig:
                        s = "AriadneState";
                        break;
                }
                return new Uri($"http://{m_ipAdress}:7744/api/{s}");
            }
        }

        public string NetworkAddress
        {
            set
            {
                // A string that does not parse clears any address set earlier.
                if (!IPAddress.TryParse(value, out m_ipAdress))
                    m_ipAdress = null;
            }
        }
        /// <summary>
        /// A repeated name replaces the earlier value, so the last call wins.
        /// </summary>
        public void AddParameter(string name, string value)
        {
            if (m_params == null)
                m_params = new Dictionary<string, string>();
            if (!m_params.ContainsKey(name))
                m_params.Add(name, value);
            m_params[name] = value;
        }
        /// <summary>
        /// Joins the pairs as key=value with '&amp;' and no URL encoding; for example {a:1, b:2}
        /// gives '?a=1&amp;b=2'.
        /// </summary>
        public string UrlComposite() 
        {
            var builder = new StringBuilder();
            // m_params stays null until AddParameter is first called; then the query is just "?".
            foreach (var pair in m_params ?? new Dictionary<string, string>()) 
            {
                if (builder.Length > 0)
                    builder.Append('&');

                builder.Append(pair.Key).
                        Append('=').
                        Append(pair.Value);
            }
            var query = builder.ToString();
            //trim leading & so it's a valid query string
            var queryString = query.StartsWith("&") ? query.Substring(2) : query;
            query = "?" + queryString;
            return query;
        }
    }
}
