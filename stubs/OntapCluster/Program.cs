// Stand-in for a NetApp ONTAP cluster, which can't be had here: it is no cluster, only its
// ONTAPI (ZAPI) endpoint for the NetApp sensors to run against on this machine. It listens on
// 127.0.0.1 at the port it is given, reads a cluster data file (see cluster.xml) and answers
// system-get-version, perf-object-get-instances, net-port-get-iter and net-interface-get-iter by
// selecting from it. Wrong credentials get HTTP 401, any other API the failed status.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace OntapCluster
{
    public static class Program
    {
        private static readonly XNamespace Ns = "http://www.netapp.com/filer/admin";
        private static readonly Dictionary<string, string> IterRecords = new Dictionary<string, string>
        {
            ["net-port-get-iter"] = "net-port-info",
            ["net-interface-get-iter"] = "net-interface-info"
        };

        /// <summary>
        /// Usage: OntapCluster PORT DATAFILE
        /// </summary>
        public static void Main(string[] args)
        {
            Start(int.Parse(args[0]), args[1]);
            Console.WriteLine("ONTAP stand-in listening on http://127.0.0.1:{0}/ with {1}", args[0], args[1]);
            Thread.Sleep(Timeout.Infinite);
        }

        public static HttpListener Start(int port, string dataFile)
        {
            XElement cluster = XElement.Load(dataFile);
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
            listener.Start();
            Task.Run(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); }
                    catch (HttpListenerException) { return; }
                    catch (ObjectDisposedException) { return; }
                    Answer(cluster, context);
                }
            });
            return listener;
        }

        private static void Answer(XElement cluster, HttpListenerContext context)
        {
            using (HttpListenerResponse response = context.Response)
            {
                string credentials = (string)cluster.Attribute("user") + ":" + (string)cluster.Attribute("password");
                if (context.Request.Headers["Authorization"] != "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials)))
                {
                    response.StatusCode = 401;
                    return;
                }

                XElement api = XElement.Load(context.Request.InputStream).Elements().First();
                string name = api.Name.LocalName;
                XElement results;
                if (name == "system-get-version")
                {
                    results = Passed(cluster.Element(Ns + "version"), cluster.Element(Ns + "version-tuple"));
                }
                else if (name == "perf-object-get-instances")
                {
                    List<string> uuids = api.Descendants(Ns + "instance-uuid").Select(uuid => uuid.Value).ToList();
                    results = Passed(new XElement(Ns + "instances", cluster.Elements(Ns + "perf-object")
                        .Where(perfObject => (string)perfObject.Attribute("name") == (string)api.Element(Ns + "objectname"))
                        .Elements(Ns + "instance-data")
                        .Where(instance => uuids.Contains((string)instance.Element(Ns + "uuid")))));
                }
                else if (IterRecords.TryGetValue(name, out string record))
                {
                    // A record is selected when each field of the query equals its own.
                    IEnumerable<XElement> fields = api.Elements(Ns + "query").Elements(Ns + record).Elements();
                    // Here records match only when every query field's text is exactly equal, and
                    // all matches come back in one reply. ONTAP queries also accept patterns such
                    // as wildcards, and ONTAP pages get-iter replies with next-tag.
                    List<XElement> records = cluster.Elements(Ns + record)
                        .Where(candidate => fields.All(field => (string)candidate.Element(field.Name) == field.Value)).ToList();
                    results = Passed(new XElement(Ns + "attributes-list", records), new XElement(Ns + "num-records", records.Count));
                }
                else
                {
                    results = new XElement(Ns + "results", new XAttribute("status", "failed"), new XAttribute("errno", "13005"),
                        new XAttribute("reason", "Unable to find API: " + name));
                }

                byte[] body = Encoding.UTF8.GetBytes(new XElement(Ns + "netapp", new XAttribute("version", "1.21"), results).ToString());
                response.ContentType = "text/xml";
                response.OutputStream.Write(body, 0, body.Length);
            }
        }

        private static XElement Passed(params object[] content)
        {
            return new XElement(Ns + "results", new XAttribute("status", "passed"), content);
        }
    }
}
