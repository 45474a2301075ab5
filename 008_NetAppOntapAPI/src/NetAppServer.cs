/*
 * Holds the connection to one cluster, built from the Host, Port, Protocol, User and Password
 * items that Utils.LoadConfig registers. The constructor already calls system-get-version, so a
 * wrong host or wrong credentials throw before any counter is read. The public getters go through
 * GetCounters (perf-object-get-instances) or GetInfo (a get-iter query), and both of those go
 * through Call. Call wraps the request in the netapp envelope, posts it, waits for the answer and
 * checks both the HTTP status and the results status. Counter values come back as text, and
 * Utils.GetAs converts them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Xml.Linq;
using Lordalix.Config;
using Lordalix.Logging;
using NetAppUtils;

namespace NetAppOntapAPI
{
    /// <summary>
    /// An ONTAPI (ZAPI) client for one cluster. Each call POSTs a netapp request with HTTP basic
    /// auth and returns the results element; a failed status or an HTTP error throws.
    /// </summary>
    public class NetAppServer
    {
        /// <summary>
        /// Every element is built and looked up in this namespace. An Element lookup without it
        /// gives null.
        /// </summary>
        private static readonly XNamespace Ns = "http://www.netapp.com/filer/admin";
        private readonly HttpClient _client = new HttpClient();
        private readonly Uri _uri;
        private readonly Logger _logger;

        public int VersionGeneration { get; private set; }
        public int VersionMajor { get; private set; }

        public NetAppServer(Config config, ref Logger logger)
        {
            _logger = logger;
            _uri = new Uri(string.Format("{0}://{1}:{2}/servlets/netapp.servlets.admin.XMLrequest_filer", (Protocol)config["Protocol"], config["Host"], config["Port"]));
            _client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic",
                Convert.ToBase64String(Encoding.UTF8.GetBytes(config["User"] + ":" + config["Password"])));

            // A 401 throws here as "system-get-version failed: HTTP 401 Unauthorized", which makes
            // construction fail.
            XElement version = Call("system-get-version").Element(Ns + "version-tuple").Element(Ns + "system-version-tuple");
            // The explicit int conversion parses the element text. If the element is missing, the
            // conversion throws ArgumentNullException.
            VersionGeneration = (int)version.Element(Ns + "generation");
            VersionMajor = (int)version.Element(Ns + "major");
        }

        /// <summary>
        /// The counters of the nic_common instance with this uuid (node:kernel:port).
        /// </summary>
        public Dictionary<string, string> getNicCounter(string uuid)
        {
            return GetCounters("nic_common", uuid);
        }

        public Dictionary<string, string> GetLifCounter(string uuid)
        {
            return GetCounters("lif", uuid);
        }

        /// <summary>
        /// The net-port-info fields of the node and port that the nic uuid (node:kernel:port) names.
        /// </summary>
        public Dictionary<string, object> GetPhysicalPortInfo(string nicUuid)
        {
            string[] parts = nicUuid.Split(':');
            // For "n1:kernel:e0a" the node is n1 and the port is e0a, and the middle part is not
            // used. A uuid without any colon makes both node and port the whole string.
            return GetInfo("net-port-get-iter", "net-port-info", nicUuid, E("node", parts[0]), E("port", parts[parts.Length - 1]));
        }

        public Dictionary<string, object> GetNetworkInterfaceInfo(string name)
        {
            return GetInfo("net-interface-get-iter", "net-interface-info", name, E("interface-name", name));
        }

        private Dictionary<string, string> GetCounters(string objectName, string uuid)
        {
            // The request names one uuid, so only the first instance-data is read. If none comes
            // back, that is reported by the throw below.
            XElement instance = Call("perf-object-get-instances", E("objectname", objectName), E("instance-uuids", E("instance-uuid", uuid)))
                .Elements(Ns + "instances").Elements(Ns + "instance-data").FirstOrDefault();
            if (instance == null)
            {
                throw new Exception(string.Format("No {0} instance with uuid {1}.", objectName, uuid));
            }
            // A counter without a value element maps to null. Two counters with the same name make
            // ToDictionary throw ArgumentException.
            return instance.Element(Ns + "counters").Elements(Ns + "counter-data")
                .ToDictionary(counter => (string)counter.Element(Ns + "name"), counter => (string)counter.Element(Ns + "value"));
        }

        /// <summary>
        /// The fields of the first record that the query selects: text for a plain field, the
        /// element itself for a nested one.
        /// </summary>
        private Dictionary<string, object> GetInfo(string api, string info, string id, params XElement[] query)
        {
            // The request nests the query as query > info > fields, for example query >
            // net-port-info > node n1, port e0a. The cluster does the selecting, and only the
            // first record returned is used.
            XElement record = Call(api, E("query", E(info, query))).Elements(Ns + "attributes-list").Elements(Ns + info).FirstOrDefault();
            if (record == null)
            {
                throw new Exception(string.Format("No {0} found for {1}.", info, id));
            }
            // Nested fields stay as XElement so callers can read their children. Plain fields
            // become their text.
            return record.Elements().ToDictionary(field => field.Name.LocalName, field => field.HasElements ? (object)field : field.Value);
        }

        private static XElement E(string name, params object[] content)
        {
            return new XElement(Ns + name, content);
        }

        private XElement Call(string api, params object[] content)
        {
            _logger?.Log("Calling " + api);
            XElement request = new XElement(Ns + "netapp", new XAttribute("version", "1.21"), E(api, content));
            // GetAwaiter().GetResult() blocks until the answer arrives. It also rethrows the
            // original exception rather than an AggregateException.
            HttpResponseMessage response = _client.PostAsync(_uri, new StringContent(request.ToString(SaveOptions.DisableFormatting), Encoding.UTF8, "text/xml"))
                .GetAwaiter().GetResult();
            if (!response.IsSuccessStatusCode)
            {
                throw new Exception(string.Format("{0} failed: HTTP {1} {2}", api, (int)response.StatusCode, response.ReasonPhrase));
            }

            // A body that is not XML throws XmlException here.
            XElement results = XElement.Parse(response.Content.ReadAsStringAsync().GetAwaiter().GetResult()).Element(Ns + "results");
            // Any status other than "passed" throws with the reason text, and so does a missing
            // status attribute.
            if ((string)results.Attribute("status") != "passed")
            {
                throw new Exception(string.Format("{0} failed: {1}", api, (string)results.Attribute("reason")));
            }
            return results;
        }
    }
}
