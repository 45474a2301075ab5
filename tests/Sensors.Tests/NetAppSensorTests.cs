/*
 * Runs each built sensor as a separate dotnet process against the stub cluster and checks the PRTG
 * XML it writes to standard output. Run writes the cluster text to a temporary file, finds a free
 * port, starts the stub there and passes the host, port, http and user arguments ahead of the
 * test's own. Channels reduces each result to "id=value mode", so whole replies compare as short
 * strings. The last fact calls Utils.GetAs directly.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Xml.Linq;
using NetAppUtils;
using Xunit;

namespace Sensors.Tests
{
    /// <summary>
    /// Each sensor runs as PRTG runs it, against the ONTAP stand-in serving data written here.
    /// </summary>
    public class NetAppSensorTests
    {
        private const string Nic = "NetAppCDotNicSensor";
        private const string Lif = "NetAppCDotLifSensor";

        /// <summary>
        /// major drives the version check on the health channel. portStatus replaces the
        /// health-status element of n1/e0a, and "" removes it. The n2/e0a and lif2 records are
        /// decoys, so the right record is found only if node, port and name are actually matched.
        /// </summary>
        private static string Cluster(int major, string portStatus = "<health-status>healthy</health-status>")
        {
            return $@"<cluster xmlns=""http://www.netapp.com/filer/admin"" user=""admin"" password=""secret"">
  <version-tuple><system-version-tuple><generation>9</generation><major>{major}</major></system-version-tuple></version-tuple>
  <perf-object name=""nic_common"">
    <instance-data><uuid>n1:kernel:e0b</uuid><counters>{Counters(90, "tx_bytes", "rx_bytes", "tx_errors", "rx_errors", "link_up_to_downs")}</counters></instance-data>
    <instance-data><uuid>n1:kernel:e0a</uuid><counters>{Counters(10, "tx_bytes", "rx_bytes", "tx_errors", "rx_errors", "link_up_to_downs")}</counters></instance-data>
  </perf-object>
  <perf-object name=""lif"">
    <instance-data><uuid>svm1:lif1</uuid><counters>{Counters(20, "sent_data", "recv_data", "sent_packet", "recv_packet", "sent_errors", "recv_errors", "instance_name", "current_port")}</counters></instance-data>
  </perf-object>
  <net-port-info><node>n2</node><port>e0a</port><health-status>degraded</health-status></net-port-info>
  <net-port-info><node>n1</node><port>e0a</port>{portStatus}</net-port-info>
  <net-interface-info><interface-name>lif2</interface-name><is-home>true</is-home></net-interface-info>
  <net-interface-info><interface-name>26</interface-name><is-home>false</is-home></net-interface-info>
</cluster>";
        }

        /// <summary>
        /// The counters take the values first, first + 1, and so on.
        /// </summary>
        private static string Counters(int first, params string[] names)
        {
            // For example, Counters(10, five names) gives tx_bytes=10, rx_bytes=11, tx_errors=12,
            // rx_errors=13 and link_up_to_downs=14.
            return string.Concat(names.Select((name, i) => $"<counter-data><name>{name}</name><value>{first + i}</value></counter-data>"));
        }

        private static XElement Run(string sensor, string cluster, params string[] args)
        {
            string dataFile = Path.GetTempFileName();
            File.WriteAllText(dataFile, cluster);
            // Port 0 lets the operating system pick a free port. The probe is stopped so the stub
            // can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            // Disposing the listener stops it. Its GetContext then throws, which ends the stub's
            // accept loop.
            using (HttpListener listener = OntapCluster.Program.Start(port, dataFile))
            {
                var start = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true };
                foreach (string arg in new[] { sensor + ".dll", "-host=127.0.0.1", "-port=" + port, "-protocol=http", "-user=admin" }.Concat(args))
                {
                    start.ArgumentList.Add(arg);
                }
                using (Process process = Process.Start(start))
                {
                    // All of standard output is read before WaitForExit, so a full pipe cannot
                    // stall the sensor.
                    string reply = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    return XElement.Parse(reply);
                }
            }
        }

        private static string[] Channels(XElement reply)
        {
            // A result without a mode element leaves nothing after the space, so "5=1 " means the
            // channel has no mode.
            return reply.Elements("result").Select(result => $"{result.Element("channelid").Value}={result.Element("value").Value} {(string)result.Element("mode")}").ToArray();
        }

        [Fact]
        public void NicSensorReportsTheCountersOfItsPort()
        {
            XElement reply = Run(Nic, Cluster(3), "-password=secret", "-uuid=n1:kernel:e0a");

            Assert.Equal("OK", (string)reply.Element("text"));
            // The e0a counters 10 to 13 appear as Difference channels 0 to 3, and 14 appears as
            // absolute channel 4. Channel 5 is 1 for the healthy port. The e0b instance, with
            // counters starting at 90, is not read.
            Assert.Equal(new[] { "0=10 Difference", "1=11 Difference", "2=12 Difference", "3=13 Difference", "4=14 ", "5=1 " }, Channels(reply));
        }

        [Fact]
        public void NicHealthChannelFollowsThePortStatusFromOntap92()
        {
            // With generation 9, major 2 adds channel 5: healthy gives 1, degraded gives 2, and a
            // missing health-status gives 3. Major 1 ends at channel 4.
            Assert.Equal("5=1 ", Channels(Run(Nic, Cluster(2), "-password=secret", "-uuid=n1:kernel:e0a")).Last());
            Assert.Equal("5=2 ", Channels(Run(Nic, Cluster(2, "<health-status>degraded</health-status>"), "-password=secret", "-uuid=n1:kernel:e0a")).Last());
            Assert.Equal("5=3 ", Channels(Run(Nic, Cluster(2, ""), "-password=secret", "-uuid=n1:kernel:e0a")).Last());
            Assert.Equal("4=14 ", Channels(Run(Nic, Cluster(1), "-password=secret", "-uuid=n1:kernel:e0a")).Last());
        }

        [Fact]
        public void LifSensorReportsTheCountersAndHomeOfItsInterface()
        {
            // The password is given only in its Base64 form under the pae_password alias.
            XElement reply = Run(Lif, Cluster(3), "-pae_password=c2VjcmV0", "-uuid=svm1:lif1");

            // The LIF counters start at 20, so current_port is 27, the value in the text, and
            // instance_name is 26. Interface 26 has is-home false, which gives channel 6 the value
            // 2.
            Assert.Equal("OK - Current port: 27", (string)reply.Element("text"));
            Assert.Equal(new[] { "0=20 Difference", "1=21 Difference", "2=22 Difference", "3=23 Difference", "4=24 Difference", "5=25 Difference", "6=2 " }, Channels(reply));
        }

        [Fact]
        public void ErrorRepliesNameWhatFailed()
        {
            // These three runs fail at three different points. The unknown uuid fails in
            // GetCounters. The wrong password gets a 401 from the stub in the NetAppServer
            // constructor. The missing password fails in LoadConfig, whose error carries the help
            // text.
            XElement unknown = Run(Nic, Cluster(3), "-password=secret", "-uuid=n9:kernel:e0z");
            XElement refused = Run(Lif, Cluster(3), "-password=wrong", "-uuid=svm1:lif1");
            XElement incomplete = Run(Lif, Cluster(3), "-uuid=svm1:lif1");

            Assert.Equal("1", (string)unknown.Element("error"));
            Assert.Equal("No nic_common instance with uuid n9:kernel:e0z.", (string)unknown.Element("text"));
            Assert.Equal("system-get-version failed: HTTP 401 Unauthorized", (string)refused.Element("text"));
            Assert.StartsWith("Missing mandatory parameter (Password) (-password|pae_password=)\n\nMandatory Parameter:", (string)incomplete.Element("text"));
        }

        [Fact]
        public void GetAsConvertsValuesAndNamesAMissingKey()
        {
            var data = new Dictionary<string, string> { ["rx_bytes"] = "1234", ["is-home"] = "true" };

            Assert.Equal(1234L, Utils.GetAs<long>(data, "rx_bytes"));
            // This is the object-valued overload, as GetInfo returns it. The text "true" converts
            // to a bool.
            Assert.True(Utils.GetAs<bool>(data.ToDictionary(entry => entry.Key, entry => (object)entry.Value), "is-home"));
            Assert.Equal("The value tx_bytes is missing.", Assert.Throws<KeyNotFoundException>(() => Utils.GetAs<long>(data, "tx_bytes")).Message);
        }
    }
}
